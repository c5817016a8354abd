/*
 * Works out which settings a workflow task shows, which options its lists offer and which values
 * it falls back to, whenever the task is edited. Variables is the entry point: it records the
 * function group being edited in the shared static m_editedGroup, then either runs
 * AdjustTaskVariables for the listed base classes or hands the task to its own AdjustVariables.
 * AdjustTaskVariables walks the sections in a fixed order: vortex, dispenser, aspirate position,
 * prime, piercer, wash, mix location, reset-on-error, drain rack and anti-drip. The prime and wash
 * sections can return early when one group is being edited. The vortex helpers pass type and
 * rack-class changes through the task's VortexEditData record, which AdjustTaskVariables clears
 * after each vortex pass.
 */
using System;
using daltaRa.Commands;
using daltaRa.Common;
using System.Diagnostics;
using System.Collections.Generic;
using daltaRa.Database;
using daltaRa.Data;
using daltaRa.Sampler;
using System.Linq;
using static daltaRa.Sampler.AccessoryRead;

namespace daltaRa.Tasks.Common
{
	public class AdjustTask
	{

		/// <summary>
		/// Function group currently being edited, shared by every task because it is static. -1
		/// means no single group, so every section is processed; any other value limits the prime
		/// and wash sections to that group and lets them return early.
		/// </summary>
		private static int m_editedGroup = -1;
		public static int EditedGroup
		{
			get { return m_editedGroup; }
			set { m_editedGroup = value; }
		}

		/// <summary>
		/// Fallback limits and initial values for the two shaker types, "2 Pin" and "4 Pin". The
		/// RPM getters take the type as a string and fall back to the 2 Pin value for any other
		/// string, while the mix-time and acceleration getters throw on it.
		/// </summary>
		public static class DEFAULT
		{
			private const int _MAX_RPM = 2100;
			private const int _MIN_RPM = 120;

			private const int _MAX_RPM_4PIN = 1100;
			private const int _MIN_RPM_4PIN = 300;

			/// <summary>
			/// When running from Visual Studio the limit comes from the ShakerMaxRpm setting
			/// instead of the constants. Otherwise "4 Pin" gives 1100, and "2 Pin" or any other
			/// string gives 2100.
			/// </summary>
			public static int MAX_RPM(string type = "2 Pin")
			{
				if (AppGlobals.runningFromVisualStudio)
                    return Convert.ToInt32( SysData.UofW.Settings.GetSingle("ShakerMaxRpm").Value );

				if (type == "2 Pin")
					return _MAX_RPM;
				else if (type == "4 Pin")
					return _MAX_RPM_4PIN;
			    else
				    return _MAX_RPM;
			}
			/// <summary>
			/// Mirrors MAX_RPM using the ShakerMinRpm setting. Without it, "2 Pin" gives 120 and "4
			/// Pin" gives 300. Any other string gives 100 rather than the 2 Pin value.
			/// </summary>
			public static int MIN_RPM(string type = "2 Pin")
			{
				if (AppGlobals.runningFromVisualStudio)
				    return Convert.ToInt32(SysData.UofW.Settings.GetSingle("ShakerMinRpm").Value);

				if (type == "2 Pin")
					return _MIN_RPM;
				else if (type == "4 Pin")
					return _MIN_RPM_4PIN;
				else
					return 100;
			}
			/// <summary>
			/// The safe range and default that SetRangeValuesToSafeDefaults writes onto the vortex
			/// speed variable when no rack-class RPM data can be used.
			/// </summary>
			public const int __SAFE_MAX_RPM = 1000;
			public const int __SAFE_MIN_RPM = 120;
			public const int __SAFE_RECOMMENDED_RPM = 300;

			/// <summary>
			/// Initial 2 Pin settings. ManageTypeChange compares the previous editor values against
			/// MIX_TIME and MIN_ACCELERATION_TIME to decide whether the user changed them.
			/// </summary>
			public const int SPEED = 500;
			public const int MIX_TIME = 0;
			public const int SERIAL_PORT = 1;
			public const int MIN_ACCELERATION_TIME = 2;
			public const int MAX_ACCELERATION_TIME = 30;
			public const string WAIT_FOR_COMPLETION = "No";

			/// <summary>
			/// 4 Pin counterparts of the settings above. Only the 4 Pin default for waiting on
			/// completion is "Yes", which matches ManageListData locking that option to "Yes" for 4
			/// Pin.
			/// </summary>
			public const int _SPEED_4PIN = 300;
			public const int _MIX_TIME_4PIN = 0;
			public const int _SERIAL_PORT_4PIN = 1;
			public const int _MIN_ACCELERATION_TIME_4PIN = 2;
			public const int _MAX_ACCELERATION_TIME_4PIN = 30;
			public const string _WAIT_FOR_COMPLETION_4PIN = "Yes";
			
			/// <summary>
			/// Used when the shaker type changes and the user kept the old default mix time; both
			/// known types currently give 0. Any other type string throws.
			/// </summary>
			public static int GetDefaultMixTime(string type)
			{
				if (type == "2 Pin")
					return MIX_TIME;
				else if (type == "4 Pin")
					return _MIX_TIME_4PIN;

				else
					throw new Exception("DEFAULT->GetDefaultSpeed() was passed an invalid type: " + type);
			}
			/// <summary>
			/// Returns the minimum acceleration time for the type, 2 for both known types. Unknown
			/// types throw instead of falling back.
			/// </summary>
			public static int GetDefaultAccellerationTime(string type)
			{
				if (type == "2 Pin")
					return MIN_ACCELERATION_TIME;
				else if (type == "4 Pin")
					return _MIN_ACCELERATION_TIME_4PIN;
				else
					throw new Exception("DEFAULT->GetDefaultSpeed() was passed an invalid type: " + type);
			}
		}



		#region VARIABLES


		/// <summary>
		/// Convenience overload that reuses the group stored by the last edit, so a call with no
		/// group keeps the previous restriction, or -1 if none was ever set.
		/// </summary>
		public static void Variables(wfTaskBase task, string baseClass)
		{
			Variables(task, baseClass, m_editedGroup);
		}

		/// <summary>
		/// A null base class returns without touching m_editedGroup. Both switch branches store the
		/// group before adjusting, so the task-specific AdjustVariables can read the same value
		/// through EditedGroup.
		/// </summary>
		public static void Variables(wfTaskBase task, string baseClass, int functionGroup)
		{
			if (baseClass == null)
				return;

			switch (baseClass)
			{
				// These base classes share the generic rules in AdjustTaskVariables; every other
				// base class adjusts itself.
				case "LH_Aliquot_BaseProcedure":
				case "LH_Addition_BaseProcedure":
				case "Base_Set_Remaining_Volume":
				case "LH_Filtering":
				case "Base_SPE_CEW":
				case "Base_SPE_Dry":
				case "SyringeMix":
				case "XT_Dispenser_BaseProcedure":
				case "Base_SPE_Load":
				case "Base_SPE_Elute":
					m_editedGroup = functionGroup;
					AdjustTaskVariables(task);
					break;

				default:
					m_editedGroup = functionGroup;
					task.AdjustVariables();
					break;
			}
		}

		/// <summary>
		/// Both the rack position and the wash method variables must exist, otherwise nothing
		/// changes. The wash method is offered only when the rack position is "IN RACK". Any other
		/// position hides it and forces it to "TRAY PUMP", so a hidden choice never keeps a stale
		/// value.
		/// </summary>
		private static void AdjustDrainRackVariables(wfTaskBase task)
		{
			if (
				( task.Variables.Contains(EnumVarName.gDrainRackPosition) == false ) || 
				( task.Variables.Contains(EnumVarName.gDrainWashMethod) == false ) 
			)
				return;

			if (
				( task.Variables.Contains(EnumVarName.gDrainRackPosition)) &&
				( task.Variables[EnumVarName.gDrainRackPosition].Value == "IN RACK")
			)
			{
				task.Variables[EnumVarName.gDrainWashMethod].IsHidden = false;
			}
			else
			{
				task.Variables[EnumVarName.gDrainWashMethod].IsHidden = true;
				task.Variables[EnumVarName.gDrainWashMethod].Value = "TRAY PUMP";
			}
		}

		/// <summary>
		/// Shows the anti-drip switch whenever the task has it. Its three detail settings (in bath,
		/// duration, height) are shown only while the switch reads exactly "YES", and hidden
		/// otherwise.
		/// </summary>
		private static void AdjustAntiDripVariables(wfTaskBase task)
		{
			if (task.Variables.Contains(EnumVarName.gAntiDripBeforeBreak) == false)
				return;

			task.Variables[EnumVarName.gAntiDripBeforeBreak].IsHidden = false;

			if (task.Variables[EnumVarName.gAntiDripBeforeBreak].Value == "YES")
			{
				task.Variables[EnumVarName.gAntiDripBeforeBreakInBath].IsHidden = false;
				task.Variables[EnumVarName.gAntiDripBeforeBreakDuration].IsHidden = false;
				task.Variables[EnumVarName.gAntiDripBeforeBreakHeight].IsHidden = false;
			}
			else
			{
				task.Variables[EnumVarName.gAntiDripBeforeBreakInBath].IsHidden = true;
				task.Variables[EnumVarName.gAntiDripBeforeBreakDuration].IsHidden = true;
				task.Variables[EnumVarName.gAntiDripBeforeBreakHeight].IsHidden = true;
			}
		}

		/// <summary>
		/// Applies the shared visibility and list rules, in order, to tasks routed here by
		/// Variables. Later sections read values that earlier ones may have rewritten. For example,
		/// the syringe-mix waste group reads the prime destination that the prime section may have
		/// forced. Early returns in the prime and wash sections skip everything after them,
		/// including the reset-on-error, drain rack and anti-drip sections at the end.
		/// </summary>
		private static void AdjustTaskVariables(wfTaskBase task)
		{
			#region Variable Variable's ListData/Value Changes

			// Deck groups whose rack suits the task's tool class. The two lists derived from it
			// below are strings fed straight into ListData and concatenated after fixed choices
			// such as "WASTE STATION|".
			var deckGroups_rackMatchingTaskToolType = CommandBase.GetDeckGroupListByTool(task.DeckGroups, task.ToolClassID);
			var allTaskOutTubeDeckGroups	= CommandBase.GetDeckGroupListByObjectType(_STR.Cat("TUBE", SMPORT.GetAllOutputPorts()), deckGroups_rackMatchingTaskToolType);
			var allTaskInObjs				= CommandBase.GetDeckGroupListByObjectType(ObjectHelper.GetAllInputObjects(), deckGroups_rackMatchingTaskToolType);

			// The vortex settings a liquid task takes from VortexMix.LoadMixOptionsVariables show
			// only while its Mix Type is Vortex Mix, as the gMixLocation settings below do.
			if (task.Variables.Contains(EnumVarName.MixType) && task.Variables.Contains(EnumVarName.MIX_TIME))
				foreach (EnumVarName vortexVar in new[] { EnumVarName.MIX_SETTINGS_MOMENT_TYPE, EnumVarName.MIX_TYPE, EnumVarName.MIX_TIME, EnumVarName.MIX_SPEED, EnumVarName.MIX_ACCEL_TIME, EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING })
					task.Variables[vortexVar].IsHidden = task.Variables[EnumVarName.MixType].Value != "Vortex Mix";

			// The dispenser never shows the prime type or tube destination. Instead the tube
			// destination is derived from the station choice: "WASTE STATION" gives "TO WASTE",
			// and any other station gives "TO TUBE (First to Waste)".
			if (task.BaseClass == "XT_Dispenser_BaseProcedure")
			{
				task.Variables[EnumVarName.gPrimeType].IsHidden = true;
				task.Variables[EnumVarName.gPrimeDestTubeGroup].IsHidden = true;
				if (task.Variables[EnumVarName.gPrimeDestStationGroup].Value == "WASTE STATION")
				{
					task.Variables[EnumVarName.gPrimeDestTubeGroup].Value = "TO WASTE";
				}
				else
				{
					task.Variables[EnumVarName.gPrimeDestTubeGroup].Value = "TO TUBE (First to Waste)";
				}
			}

			// Adjust Aspirate position if Source IsType("TUBE") != true
			AdjustAspiratePositionVariable(task);

			if (task.Variables.Contains("PrimeMethod"))
			{
				#region PrimeMethods

				// Prime rules run only when the prime variable belongs to the edited group, or
				// when no group is being edited (-1).
				if ((task.Variables["PrimeMethod"].FunctionGroup == m_editedGroup) ||
					(m_editedGroup == -1))
				{
					// Upper-cased so "Never" and "NEVER" pick the same branch; "ALWAYS" is
					// compared in the same upper-case form further down.
					var aPrimeMethodVarValue = task.Variables["PrimeType"].Value.ToUpper();
					switch (aPrimeMethodVarValue)
					{
						// No priming: every prime destination and source setting is hidden, and
						// the station group goes back to its default so a hidden field carries no
						// stale choice.
						case "NEVER":
							task.Variables[EnumVarName.gPrimeDestTubeGroup].IsHidden = true;
							task.Variables[EnumVarName.gPrimeDestStationGroup].IsHidden = true;
							task.Variables[EnumVarName.gPrimeDestTrayRow].IsHidden = true;
							task.Variables[EnumVarName.gPrimeDestTrayColumn].IsHidden = true;
							task.Variables[EnumVarName.gPrimeSourceTubeGroup].IsHidden = true;
							task.Variables[EnumVarName.gPrimeSourceTrayRow].IsHidden = true;
							task.Variables[EnumVarName.gPrimeSourceTrayColumn].IsHidden = true;
							task.Variables[EnumVarName.gPrimeEmptyBehavior].IsHidden = true;

							if (task.Variables.Contains(EnumVarName.gPrimeDestStationGroup))
								task.Variables[EnumVarName.gPrimeDestStationGroup].Value = task.Variables[EnumVarName.gPrimeDestStationGroup].DefaultValue;
							if (task.Variables.Contains(EnumVarName.gPrimeWasteGroup))
								task.Variables[EnumVarName.gPrimeWasteGroup].IsHidden = true;

							// While editing a single group, stop here; CheckPrimeGroupSettings and
							// all later sections are skipped for this call.
							if (m_editedGroup != -1)
								return;
							break;

						default:
							// The dispenser already hid its prime fields above, so only other base
							// classes re-show them here.
							if (task.BaseClass != "XT_Dispenser_BaseProcedure")
							{
								task.Variables[EnumVarName.gPrimeDestTubeGroup].IsHidden = false;
								task.Variables[EnumVarName.gPrimeDestTrayRow].IsHidden = false;
								task.Variables[EnumVarName.gPrimeDestTrayColumn].IsHidden = false;
								task.Variables[EnumVarName.gPrimeSourceTubeGroup].IsHidden = false;
								task.Variables[EnumVarName.gPrimeSourceTrayRow].IsHidden = false;
								task.Variables[EnumVarName.gPrimeSourceTrayColumn].IsHidden = false;
								task.Variables[EnumVarName.gPrimeEmptyBehavior].IsHidden = false;
								if (task.Variables.Contains(EnumVarName.gPrimeWasteGroup))
									task.Variables[EnumVarName.gPrimeWasteGroup].IsHidden = false;
							}

							// Base-class defaults for the station list and the tube-destination
							// options. The aux group checks below may replace both.
							string primeDestGroups_ = wfTaskBase.GetDefaultPrimeWasteGroupCompatibleList(task.BaseClass);
							string primeTypeOptions = wfTaskBase.GetDefaultPrimeMethodOptions(task.BaseClass);

							// The aux group's rack decides the prime destinations. An input port
							// can only prime to waste, with stations limited to output ports.
							// All-input, DNI or DLI ports and non-port racks get the default
							// options. A port of any other kind throws.
							if (task.AuxDeckGroup != null)
							{
								if (task.AuxDeckGroup.CurrentRack.isPortType())
								{
									if (task.AuxDeckGroup.CurrentRack.IsType(SMPORT.GetInputPorts()))
									{
										task.Variables[EnumVarName.gPrimeDestTubeGroup].ListData = "TO WASTE";
										task.Variables[EnumVarName.gPrimeDestTubeGroup].Value = "TO WASTE";

										if (task.Variables.Contains(EnumVarName.gPrimeDestStationGroup))
										{
											primeDestGroups_ = CommandBase.GetDeckGroupListByObjectType(SMPORT.GetAllOutputPorts(), deckGroups_rackMatchingTaskToolType);
											task.Variables[EnumVarName.gPrimeDestStationGroup].ListData = primeDestGroups_;

											var currentValue = task.Variables[EnumVarName.gPrimeDestStationGroup].Value;
											// A current station that is no longer in the rebuilt
											// list becomes "*", but only if some deck group
											// matches the tool. With no matching groups the old
											// value is left alone.
											if (deckGroups_rackMatchingTaskToolType.Count > 0 &&
												task.Variables[EnumVarName.gPrimeDestStationGroup].Data.Contains(currentValue) == false &&
												currentValue != "*")
											{
												task.Variables[EnumVarName.gPrimeDestStationGroup].Value = "*";
											}
										}

									}
									else if (task.AuxDeckGroup.CurrentRack.IsType(_STR.Cat( SMPORT.GetAllInputPorts(), "DNI_PORT", "DLI_PORT")))
									{
										task.Variables[EnumVarName.gPrimeDestTubeGroup].ListData = primeTypeOptions;
										
										if (task.Variables.Contains(EnumVarName.gPrimeDestStationGroup))
											task.Variables[EnumVarName.gPrimeDestStationGroup].ListData = primeDestGroups_;
									}
									else
									{
										throw new Exception("The selected source group is not a valid input port.");
									}
								}
								else
								{
									task.Variables[EnumVarName.gPrimeDestTubeGroup].ListData = primeTypeOptions;
									if (task.Variables.Contains(EnumVarName.gPrimeDestStationGroup))
										task.Variables[EnumVarName.gPrimeDestStationGroup].ListData = primeDestGroups_;
								}
							}

							// "TO TUBE" needs no station, so the station is hidden and reset to
							// its default. Any other destination shows it with a label chosen by
							// base class, then by destination mode.
							if (task.Variables.Contains(EnumVarName.gPrimeDestStationGroup))
							{
								if (task.Variables[EnumVarName.gPrimeDestTubeGroup].Value == "TO TUBE")
								{
									task.Variables[EnumVarName.gPrimeDestStationGroup].IsHidden = true;
									task.Variables[EnumVarName.gPrimeDestStationGroup].Value = task.Variables[EnumVarName.gPrimeDestStationGroup].DefaultValue;
								}
								else
								{
									task.Variables[EnumVarName.gPrimeDestStationGroup].IsHidden = false;
									task.Variables[EnumVarName.gPrimeDestStationGroup].ListData = primeDestGroups_;
									if (task.BaseClass == "XT_Dispenser_BaseProcedure")
									{
										task.Variables[EnumVarName.gPrimeDestStationGroup].Label = "Dispense Purge volume to";
									}
									else if (task.Variables[EnumVarName.gPrimeDestTubeGroup].Value == "TO WASTE")
									{
										task.Variables[EnumVarName.gPrimeDestStationGroup].Label = "Dispense Prime volume to";
									}
									else if (task.Variables[EnumVarName.gPrimeDestTubeGroup].Value == "TO TUBE (First to Waste)")
									{
										task.Variables[EnumVarName.gPrimeDestStationGroup].Label = "Dispense first Prime volume to";
									}
								}
							}

							// With "ALWAYS" priming the waste group is hidden again after the
							// default branch showed it.
							if (aPrimeMethodVarValue == "ALWAYS")
							{
								if ( task.Variables.Contains(EnumVarName.gPrimeWasteGroup) )
									task.Variables[EnumVarName.gPrimeWasteGroup].IsHidden = true;
							}

							if (m_editedGroup != -1)
								return;
							break;
					}

					// Reached only when no group is being edited; it swaps a hidden "*" station
					// for its default.
					CheckPrimeGroupSettings(task);
				}

				#endregion
			}
			else if (task.Variables.Contains(EnumVarName.gPrimeType) ) 
			{
				if (task.Variables[EnumVarName.gPrimeType].Value == "AUTO PURGE")
				{
					task.Variables[EnumVarName.gPrimeDestStationGroup].ListData = 
						"WASTE STATION|" + 
						CommandBase.GetDeckGroupListByObjectType("TUBE", null);
				}
			}

			// Piercer options depend on the input and output racks' pierce depth, so they are
			// refreshed on every adjustment that has the aspirate method.
			if (task.Variables.Contains(EnumVarName.gAspMethod))
				AdjustPiercerMode(task);

			if (task.Variables.Contains("WashMethod"))
			{
				#region WashMethods

				// Same group filter as the prime section: wash rules run only for the edited group
				// or when no group is being edited.
				if ((task.Variables["WashMethod"].FunctionGroup == m_editedGroup) ||
					(m_editedGroup == -1))
				{
					// Hide Basic Wash Method Options
					if (task.Variables[EnumVarName.gWashType].Value.ToUpper() == "NEVER")
					{	// Hide Variables that belong only to WashMethod:Basic
						// With no wash, the wash group resets to its default, and emptying waste
						// first is forced to "NO" along with its anti-drip details hidden. The
						// waste group stays visible, offering the waste station and output tube
						// groups.
						task.Variables[EnumVarName.gWashGroup].IsHidden = true;
						task.Variables[EnumVarName.gWashGroup].Value = task.Variables[EnumVarName.gWashGroup].DefaultValue;

						// Hide Advanced Wash Method Options
						task.Variables[EnumVarName.gWashAlcoholGroup].IsHidden = true;
						task.Variables[EnumVarName.gWashAlcoholMethod].IsHidden = true;
						task.Variables[EnumVarName.gWashPrewashGroup].IsHidden = true;
						task.Variables[EnumVarName.gWashPrewashMethod].IsHidden = true;
						task.Variables[EnumVarName.gWashCycles].IsHidden = true;
						task.Variables[EnumVarName.gWashDwellTime].IsHidden = true;

						if (task.Variables.Contains(EnumVarName.gWashPrewashDuration))
							task.Variables[EnumVarName.gWashPrewashDuration].IsHidden = true;
						if (task.Variables.Contains(EnumVarName.gWashPostrinseDuration))
							task.Variables[EnumVarName.gWashPostrinseDuration].IsHidden = true;

						if (task.Variables.Contains(EnumVarName.gWashEmptyWasteBefore))
						{
							task.Variables[EnumVarName.gWashEmptyWasteBefore].Value = "NO";
							task.Variables[EnumVarName.gWashEmptyWasteBefore].IsHidden = true;
							task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = true;
							task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = true;
							task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = true;

						}
						if (task.Variables.Contains(EnumVarName.gWashWasteGroup))
						{
							task.Variables[EnumVarName.gWashWasteGroup].IsHidden = false;
							task.Variables[EnumVarName.gWashWasteGroup].Label = "Empty waste to";
							task.Variables[EnumVarName.gWashWasteGroup].ListData = "WASTE STATION|" + allTaskOutTubeDeckGroups;
						}

						// Single-group edits stop here, skipping CheckWashGroupSettings and every
						// later section.
						if (m_editedGroup != -1)
							return;
					}
					else
					{
						// A µSPEed syringe is not offered the rinse-needle choice; other tools get
						// both fixed choices, then the task's input objects.
						if (task.ToolType == ToolData.EnumToolType.SYRINGE_USPEED)
						{
							task.Variables[EnumVarName.gWashGroup].ListData = "WASH STATION|" + allTaskInObjs;
						}
						else 
						{
							task.Variables[EnumVarName.gWashGroup].ListData = "WASH STATION|RINSE NEEDLE|" + allTaskInObjs;
						}

						// The upper-cased wash group value picks the branch: the two fixed station
						// names, or anything else, which is treated as a deck group reference.
						var washMethodVarValue = task.Variables[EnumVarName.gWashGroup].Value.ToUpper();
						switch (washMethodVarValue)
						{
							#region Washmethod: Wash Station - Advanced Options
							// Wash station: the advanced wash settings show, and the wash waste
							// group is hidden and set to "*". Emptying waste first is then allowed
							// or limited by the tool, through AllowPiercerWash.
							case "WASH STATION":
								{
									task.Variables[EnumVarName.gWashGroup].IsHidden = false;

									if (task.Variables.Contains(EnumVarName.gWashWasteGroup))
									{
										task.Variables[EnumVarName.gWashWasteGroup].IsHidden = true;
										task.Variables[EnumVarName.gWashWasteGroup].Value = "*";
									}

									if (task.Variables.Contains("PreRinseTime"))
										task.Variables[EnumVarName.gWashPrewashDuration].IsHidden = true;


									if (task.Variables.Contains(EnumVarName.gWashPostrinseDuration))
										task.Variables[EnumVarName.gWashPostrinseDuration].IsHidden = true;

									task.Variables[EnumVarName.gWashAlcoholGroup].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashAlcoholMethod].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashPrewashGroup].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashPrewashMethod].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashCycles].IsHidden = false;
									task.Variables[EnumVarName.gWashDwellTime].IsHidden = false;

									if (task.Variables.Contains(EnumVarName.gWashEmptyWasteBefore) == false)
										break;
									task.Variables[EnumVarName.gWashEmptyWasteBefore].IsHidden = false;

									// AllowPiercerWash returns an empty string when the tool may
									// wash the piercer, or a reason text otherwise.
									var toolClass = SysData.UofW.ToolClasses.GetSingle(task.ToolClassID);
									var anyWasetBeforBreakComments = AllowPiercerWash(task.ToolType, ref toolClass);

									// When the tool cannot wash the piercer, the reason text
									// replaces "YES" in the option list, and a "YES" value becomes
									// "*" so the user must choose again.
									if (anyWasetBeforBreakComments != ""
										&& (task.Variables.Contains(EnumVarName.gWashEmptyWasteBefore)))							
									{
										if (task.Variables[EnumVarName.gWashEmptyWasteBefore].Value == "YES")
											task.Variables[EnumVarName.gWashEmptyWasteBefore].Value = "*";

										task.Variables[EnumVarName.gWashEmptyWasteBefore].Data = 
											                new List<string> { "NO", anyWasetBeforBreakComments };
									}
									else
									{
										task.Variables[EnumVarName.gWashEmptyWasteBefore].Data = 
												            new List<string> { "YES", "NO" };
									}

									// The anti-drip details follow the empty-waste value after any
									// rewrite above. The "*" set just above counts as not "YES",
									// so they hide.
									if (task.Variables[EnumVarName.gWashEmptyWasteBefore].Value == "YES")
									{
										task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = false;
										task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = false;
										task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = false;
									}
									else
									{
										task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = true;
										task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = true;
										task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = true;
									}
								}
								break;
							#endregion Washmethod: Wash Station - Advanced Options

							#region Washmethod: Rinse Tank
							// Rinse needle: waste may go to the waste station or an output tube
							// group, and the post-rinse duration shows. The station-only settings
							// hide, and emptying waste first is forced to "NO" and hidden.
							case "RINSE NEEDLE":
								{
									task.Variables[EnumVarName.gWashGroup].IsHidden = false;

									if (task.Variables.Contains(EnumVarName.gWashWasteGroup))
									{
										task.Variables[EnumVarName.gWashWasteGroup].IsHidden = false;
										task.Variables[EnumVarName.gWashWasteGroup].Label = "Empty waste to";
										task.Variables[EnumVarName.gWashWasteGroup].ListData = "WASTE STATION|" + allTaskOutTubeDeckGroups;
									}

									if (task.Variables.Contains("PreRinseTime"))
										task.Variables[EnumVarName.gWashPrewashDuration].IsHidden = true;

									task.Variables[EnumVarName.gWashPostrinseDuration].IsHidden = false;
									task.Variables[EnumVarName.gWashAlcoholGroup].IsHidden = true;	
									task.Variables[EnumVarName.gWashAlcoholMethod].IsHidden = true;	
									task.Variables[EnumVarName.gWashPrewashGroup].IsHidden = true;	
									task.Variables[EnumVarName.gWashPrewashMethod].IsHidden = true;	

									task.Variables[EnumVarName.gWashCycles].IsHidden = true;
									task.Variables[EnumVarName.gWashDwellTime].IsHidden = true;

									if (task.Variables.Contains(EnumVarName.gWashEmptyWasteBefore) == false)
										break;

									task.Variables[EnumVarName.gWashEmptyWasteBefore].Value = "NO";
									task.Variables[EnumVarName.gWashEmptyWasteBefore].IsHidden = true;
									task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = true;
									task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = true;
									task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = true;
								}
								break;
								#endregion Washmethod: Rinse Tank

							// Any other value is a deck group reference. The field GetSplit
							// returns at position 1 after splitting on ":" is converted to an
							// index into task.DeckGroups. That group's rack then decides which
							// waste destinations are offered.
							default:
								#region Washmethod: XT_Dispenser
								{
									task.Variables[EnumVarName.gWashGroup].IsHidden = false;

									if (task.Variables.Contains(EnumVarName.gWashWasteGroup) && (task.BaseClass != "XT_Dispenser_BaseProcedure"))
									{
										task.Variables[EnumVarName.gWashWasteGroup].Label = "Wash waste to";
										task.Variables[EnumVarName.gWashWasteGroup].IsHidden = false;
										// A waste value without ":" does not name a deck group, so
										// it becomes "*" before the list is rebuilt.
										if (task.Variables[EnumVarName.gWashWasteGroup].Value.Contains(":") == false)
										{
											task.Variables[EnumVarName.gWashWasteGroup].Value = "*";
										}

										var washStationValue = Convert.ToInt16 ( MyString.GetSplit(1, task.Variables[EnumVarName.gWashGroup].Value, ":") );
										var wfDeckGrp = task.DeckGroups[washStationValue];

										// The wash source's rack decides the waste choices. An
										// input port limits them to output ports, and resets a
										// value missing from the new list to "*" when
										// tool-matching groups exist. All-input, DNI or DLI ports
										// and non-port groups offer the output tube groups. Any
										// other port type throws.
										if (wfDeckGrp != null && wfDeckGrp.CurrentRack.isPortType())
										{
											if (wfDeckGrp.CurrentRack.IsType(SMPORT.GetInputPorts()))
											{
												task.Variables[EnumVarName.gWashWasteGroup].ListData = CommandBase.GetDeckGroupListByObjectType(SMPORT.GetAllOutputPorts(), deckGroups_rackMatchingTaskToolType);
												var currentValue = task.Variables[EnumVarName.gWashWasteGroup].Value;
												if (deckGroups_rackMatchingTaskToolType.Count > 0 &&
													task.Variables[EnumVarName.gWashWasteGroup].Data.Contains(currentValue) == false &&
													currentValue != "*")
												{
													task.Variables[EnumVarName.gWashWasteGroup].Value = "*";
												}
											}
											else if (wfDeckGrp.CurrentRack.IsType(_STR.Cat( SMPORT.GetAllInputPorts(), "DNI_PORT", "DLI_PORT")))
											{
												task.Variables[EnumVarName.gWashWasteGroup].ListData = allTaskOutTubeDeckGroups;
											}
											else
												throw new Exception("The selected source group is not a valid input port.");
										}
										else
											task.Variables[EnumVarName.gWashWasteGroup].ListData = allTaskOutTubeDeckGroups;
									}

									if (task.Variables.Contains("PreRinseTime"))
										task.Variables[EnumVarName.gWashPrewashDuration].IsHidden = false;

									task.Variables[EnumVarName.gWashPostrinseDuration].IsHidden = true;
									task.Variables[EnumVarName.gWashAlcoholGroup].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashAlcoholMethod].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashPrewashGroup].IsHidden = false;	// Enable
									task.Variables[EnumVarName.gWashPrewashMethod].IsHidden = false;	// Enable

									task.Variables[EnumVarName.gWashCycles].IsHidden = false;
									task.Variables[EnumVarName.gWashDwellTime].IsHidden = false;

									// The wash source's start rack is looked up in the global rack
									// table. Emptying waste first is hidden when that rack is any
									// port type, and shown with YES/NO otherwise. A value without
									// ":" skips this step and leaves those settings as they were.
									var washMethodVarAssociatedObject = task.Variables[EnumVarName.gWashGroup].Value;
									var assocWashMethodVarRackIndex = -1;
									if (washMethodVarAssociatedObject.Contains(":"))
									{
										var startRackIndex = task.DeckGroups[Convert.ToInt16(MyString.GetSplit(1, washMethodVarAssociatedObject, ":"))].StartRack;
										assocWashMethodVarRackIndex = startRackIndex;

										if (DeckData.gWFRacks[assocWashMethodVarRackIndex].IsType(SMPORT.GetAllPorts()))
										{
											if (task.Variables.Contains(EnumVarName.gWashEmptyWasteBefore))
											{
												task.Variables[EnumVarName.gWashEmptyWasteBefore].Data = new List<string> { "YES", "NO"};
												task.Variables[EnumVarName.gWashEmptyWasteBefore].IsHidden = true;
												task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = true;
												task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = true;
												task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = true;
											}
										}
										else
										{
											if (task.Variables.Contains(EnumVarName.gWashEmptyWasteBefore))
											{
												task.Variables[EnumVarName.gWashEmptyWasteBefore].IsHidden = false;
												task.Variables[EnumVarName.gWashEmptyWasteBefore].Data = new List<string> { "YES", "NO"};
												if ( task.Variables[EnumVarName.gWashEmptyWasteBefore].Value == "YES" )
												{ 
													task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = false;
													task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = false;
													task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = false;
												}
												else 
												{ 
													task.Variables[EnumVarName.gWashAntiDripInBath].IsHidden = true;
													task.Variables[EnumVarName.gWashAntiDripDuration].IsHidden = true;
													task.Variables[EnumVarName.gWashAntiDripHeight].IsHidden = true;
												}
											}
										}
									}
								}
								break;
							#endregion Washmethod: XT_Dispenser
						}
					}

					// Reached when no early return happened; replaces hidden "*" wash values with
					// their defaults.
					CheckWashGroupSettings(task);
				}

				#endregion WashMethods
			}


			#region MagStirrer, VortexMix, SyringeMix

			// The mix location section. It first fixes which mix options the output rack allows,
			// then shows the settings for the chosen mode: OFF, ON or SYRINGE MIX, Vortex Mix, or
			// Magnetic Stirrer.
			if ( task.Variables.Contains( EnumVarName.gMixLocation ) )
			{
				wfTaskVariable mixVar = task.Variables[EnumVarName.gMixLocationOptions];

				if ( task.OutputDeckGroup != null )
				{
					// For rack class ID "7712" the mix option is forced to "OFF" and the location
					// hidden; every other output rack shows it.
					if ( task.OutputDeckGroup.RackClassID == "7712" )
					{
						task.Variables[ EnumVarName.gMixLocationOptions ].Value = "OFF";
						task.Variables[ EnumVarName.gMixLocation ].IsHidden = true;
					}
					else
					{
						task.Variables[ EnumVarName.gMixLocation ].IsHidden = false;
					}

					// "Magnetic Stirrer" is offered only when the output group is a stirrer.
					// Otherwise the option is removed, and a value still holding it falls back to
					// "OFF" so it never points at a missing option.
					if ( task.OutputDeckGroup.IsType( "STIRRER" ) )
					{
						const string MAG_STIRRER = "Magnetic Stirrer";
						if ( !mixVar.Data.Contains( MAG_STIRRER ) )
							mixVar.Data.Insert(mixVar.Data.Count, MAG_STIRRER);
					}
					else
					{
						mixVar.Data.RemoveAll(
							delegate(string mixOption)
							{
								return (mixOption == "Magnetic Stirrer");
							}
						);
						if ( mixVar.Value == "Magnetic Stirrer" )
							mixVar.Value = "OFF";
					}

					//Magnetic Stirrer rack class change logic
					if ( ( task.magStirrer_CurrentlySelectedRackClass == "" ) ||
						 ( task.OutputDeckGroup.RackClassID != task.magStirrer_CurrentlySelectedRackClass ) )
					{
						task.magStirrer_CurrentlySelectedRackClass = task.OutputDeckGroup.RackClassID;

						// The stack trace text is searched for the load and editor-load method
						// names to tell user-driven changes from loading.
						var sTrace = new System.Diagnostics.StackTrace().ToString();
						if ( !sTrace.Contains( ".Load(" ) &&
							 !sTrace.Contains( ".LoadWorkflow(" ) &&
							 !sTrace.Contains( ".Workflow_Editor_Load(" ) )
						{
							//rack class change caused by user?
							if ( task.Variables.Contains( EnumVarName.gMSMixMode ) )
							{
								task.Variables[ EnumVarName.gMSMixMode ].Value = MagneticStirrerComms.Settings.DEF_MODE;
								task.Variables[ EnumVarName.gMSMixDuration ].Value = MagneticStirrerComms.Settings.DEF_TIME;
								task.Variables[ EnumVarName.gMSMixRPM ].Value = Convert.ToString( MagneticStirrerComms.RpmSettings.DEF_RPM );
								task.Variables[ EnumVarName.gMSTimedDuration ].Value = MagneticStirrerComms.Settings.DEF_TIME;
								task.Variables[ EnumVarName.gMSTimedPulseRPM ].Value = Convert.ToString( MagneticStirrerComms.RpmPulseSettings.DEF_RPM );
								task.Variables[ EnumVarName.gMSTimedPulseMaxRPM ].Value = Convert.ToString( MagneticStirrerComms.RpmPulseSettings.DEF_PULSE_RPM );
								task.Variables[ EnumVarName.gMSTimedPulseDuration ].Value = MagneticStirrerComms.Settings.DEF_PULSE_DURATION;
								task.Variables[ EnumVarName.gMSTimedPulseInterval ].Value = MagneticStirrerComms.Settings.DEF_PULSE_INTERVAL;
								// The stirrer well depth is reset to 100, written as a string like
								// the other values.
								task.Variables[ EnumVarName.gMSWellDepth ].Value = Convert.ToString( 100 );
								task.Variables[ EnumVarName.gMSMixWFC ].Value = MagneticStirrerComms.Settings.DEF_WFC;

								Adjust_Magnetic_Stirrer_Variables( task );
							}
						}
					}
				}
				else
				{
					// With no output group, the stirrer option is withdrawn in the same way and
					// the location stays visible.
					task.Variables[ EnumVarName.gMixLocation ].IsHidden = false;
					mixVar.Data.RemoveAll(
						delegate(string mixOption)
						{
							return (mixOption == "Magnetic Stirrer");
						}
					);
					if ( mixVar.Value == "Magnetic Stirrer" )
						mixVar.Value = "OFF";
				}

				var gMixLocationValue = mixVar.Value;
				// OFF hides the stirrer, vortex and syringe-mix settings. If the
				// KeepItSimpleStupid flag is hidden, it is shown again with "No".
				if ( gMixLocationValue.ToUpper() == "OFF" )
				{
					if ( task.Variables.Contains( EnumVarName.gMSMixMode ) )
						Hide_Magnetic_Stirrer_Variables( task );

					task.Variables[ EnumVarName.gMixGroup ].IsHidden = true;
					task.Variables[ EnumVarName.gShakerType ].IsHidden = true;
					task.Variables[ EnumVarName.gShakeTime ].IsHidden = true;
					task.Variables[ EnumVarName.gShakeRPM ].IsHidden = true;
					task.Variables[ EnumVarName.gAccelerationTime ].IsHidden = true;
					task.Variables[ EnumVarName.gVortexWaitForCompletion ].IsHidden = true;
					if ( task.Variables.Contains( EnumVarName.gSyringeMixAbove ) )
						task.Variables[ EnumVarName.gSyringeMixAbove ].IsHidden = true;
					if ( task.Variables.Contains(EnumVarName.gSyringeMixFlowRate) )
					{
						task.Variables[EnumVarName.gSyringeMixFlowRate].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixCycles].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixPauseDuration].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushOption].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushStopVol].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushFlowRate].IsHidden = true;
					}
					if ( task.Variables.Contains( EnumVarName.gSyringeMixWasteGroup ) )
						task.Variables[ EnumVarName.gSyringeMixWasteGroup ].IsHidden = true;

					if ( task.Variables.Contains(EnumVarName.gKeepItSimpleStupid) )
					{
						if ( task.Variables[ EnumVarName.gKeepItSimpleStupid ].IsHidden )
						{
							task.Variables[ EnumVarName.gKeepItSimpleStupid ].Value = "No";
							task.Variables[ EnumVarName.gKeepItSimpleStupid ].IsHidden = false;
						}
					}
				}
				else if ( (gMixLocationValue.ToUpper() == "ON")
					  ||  (gMixLocationValue.ToUpper() == "SYRINGE MIX") )
				{
					if (task.Variables.Contains(EnumVarName.gMSMixMode))
						Hide_Magnetic_Stirrer_Variables(task);
					task.Variables[EnumVarName.gMixGroup].IsHidden = true;
					task.Variables[EnumVarName.gShakerType].IsHidden = true;
					task.Variables[EnumVarName.gShakeTime].IsHidden = true;
					task.Variables[EnumVarName.gShakeRPM].IsHidden = true;
					task.Variables[EnumVarName.gAccelerationTime].IsHidden = true;
					task.Variables[EnumVarName.gVortexWaitForCompletion].IsHidden = true;

					task.Variables[EnumVarName.gSyringeMixFlowRate].IsHidden = false;
					if (task.Variables.Contains(EnumVarName.gSyringeMixAbove))
						task.Variables[EnumVarName.gSyringeMixAbove].IsHidden = false;
					task.Variables[EnumVarName.gSyringeMixCycles].IsHidden = false;
					task.Variables[EnumVarName.gSyringeMixPauseDuration].IsHidden = false;
					task.Variables[EnumVarName.gSyringeMixFlushOption].IsHidden = false;
					task.Variables[EnumVarName.gSyringeMixFlushStopVol].IsHidden = false;
					task.Variables[EnumVarName.gSyringeMixFlushFlowRate].IsHidden = false;

					if (task.Variables.Contains(EnumVarName.gTotalSolventVolume))
					{
						// The syringe-mix waste group is offered only when there is solvent volume
						// and nothing else empties the syringe: prime is "NEVER" or goes "TO
						// TUBE", and wash is "NEVER". For example, 50 solvent with prime NEVER and
						// wash NEVER shows it, while wash WASH STATION hides it.
						if (task.Variables[EnumVarName.gTotalSolventVolume].SingleValue > 0 &&
							(task.Variables[EnumVarName.gPrimeType].Value == "NEVER" ||
								 task.Variables[EnumVarName.gPrimeDestTubeGroup].Value == "TO TUBE") &&
								(task.Variables[EnumVarName.gWashType].Value == "NEVER"))
						{
							task.Variables[EnumVarName.gSyringeMixWasteGroup].ListData = "WASTE STATION|" + allTaskOutTubeDeckGroups;
							task.Variables[EnumVarName.gSyringeMixWasteGroup].IsHidden = false;
						}
						else
						{
							task.Variables[EnumVarName.gSyringeMixWasteGroup].IsHidden = true;
						}
					}
					// An output group holding more than one object forces KeepItSimpleStupid to
					// "Yes" and hides it. One object or fewer brings it back as "No" if it was
					// hidden. With no output group it is left alone.
					if (task.OutputDeckGroup != null)
					if (task.Variables.Contains(EnumVarName.gKeepItSimpleStupid))
					{
						if (task.OutputDeckGroup.ObjectCount > 1)
						{
							if (!task.Variables[EnumVarName.gKeepItSimpleStupid].IsHidden)
							{
								task.Variables[EnumVarName.gKeepItSimpleStupid].Value = "Yes";
								task.Variables[EnumVarName.gKeepItSimpleStupid].IsHidden = true;
							}
						}
						else if (task.Variables[EnumVarName.gKeepItSimpleStupid].IsHidden)
						{
							task.Variables[EnumVarName.gKeepItSimpleStupid].Value = "No";
							task.Variables[EnumVarName.gKeepItSimpleStupid].IsHidden = false;
						}
					}
				}
				else if (gMixLocationValue == "Vortex Mix")
				{

					if ( task.Variables.Contains( EnumVarName.gMSMixMode ) )
						Hide_Magnetic_Stirrer_Variables( task );

					task.Variables[ EnumVarName.gMixGroup ].IsHidden = false;
					task.Variables[ EnumVarName.gShakerType ].IsHidden = false;
					task.Variables[ EnumVarName.gShakeTime ].IsHidden = false;
					task.Variables[ EnumVarName.gShakeRPM ].IsHidden = false;
					task.Variables[ EnumVarName.gAccelerationTime ].IsHidden = false;
					task.Variables[ EnumVarName.gVortexWaitForCompletion ].IsHidden = false;

					if ( task.Variables.Contains( EnumVarName.gSyringeMixAbove ) )
						task.Variables[ EnumVarName.gSyringeMixAbove ].IsHidden = true;
					if ( task.Variables.Contains(EnumVarName.gSyringeMixFlowRate) )
					{
						task.Variables[EnumVarName.gSyringeMixFlowRate].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixCycles].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixPauseDuration].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushOption].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushStopVol].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushFlowRate].IsHidden = true;
					}

					if ( task.Variables.Contains( EnumVarName.gSyringeMixWasteGroup ) )
						task.Variables[ EnumVarName.gSyringeMixWasteGroup ].IsHidden = true;

					if ( task.OutputDeckGroup != null )
					{
						// The first time a rack class is recorded, the RPM range and default are
						// taken from the output group. After a later rack class change, the
						// current RPM is also reset to the recommended value, since the old speed
						// may not suit the new rack.
						if ( task.vortexMix_CurrentlySelectedRackClass == "" )
						{
							task.vortexMix_CurrentlySelectedRackClass = task.OutputDeckGroup.RackClassID;
							task.Variables[ EnumVarName.gShakeRPM ].LowRange = task.GetMinimumRPM(task.OutputDeckGroup);
							task.Variables[ EnumVarName.gShakeRPM ].HighRange = task.GetMechanicalMaxRPM(task.OutputDeckGroup);
							task.Variables[ EnumVarName.gShakeRPM ].DefaultValue = task.GetRecommendedRPM(task.OutputDeckGroup);
						}
						else if ( task.OutputDeckGroup.RackClassID != task.vortexMix_CurrentlySelectedRackClass )
						{
							task.vortexMix_CurrentlySelectedRackClass = task.OutputDeckGroup.RackClassID;
							task.Variables[ EnumVarName.gShakeRPM ].Value = task.GetRecommendedRPM(task.OutputDeckGroup);
							task.Variables[ EnumVarName.gShakeRPM ].LowRange = task.GetMinimumRPM(task.OutputDeckGroup);
							task.Variables[ EnumVarName.gShakeRPM ].HighRange = task.GetMechanicalMaxRPM(task.OutputDeckGroup);
							task.Variables[ EnumVarName.gShakeRPM ].DefaultValue = task.GetRecommendedRPM(task.OutputDeckGroup);
						}

						// A failure in the vortex helpers is reported against the output group and
						// task number and written to the console instead of stopping the
						// adjustment. The finally block clears the edit record either way, so a
						// type or group change is handled once and not replayed on the next call.
						try
						{
							AdjustVortexVariables(task);
						}
						catch (Exception e)
						{
							wfMessageRouter.Error(task.OutputDeckGroup.GroupIndex, task.TaskNo, "ERROR in AdjustTask->AdjustTaskVariables()\n" + e.Message);
							Console.WriteLine("ERROR in AdjustTask->AdjustTaskVariables()\n" + e.Message);
						}
						finally
						{
							task.VortexEditData().Clear(true);
						}
					}

					if ( task.Variables.Contains(EnumVarName.gKeepItSimpleStupid) )
					{
						if ( task.Variables[ EnumVarName.gKeepItSimpleStupid ].IsHidden )
						{
							task.Variables[ EnumVarName.gKeepItSimpleStupid ].Value = "No";
							task.Variables[ EnumVarName.gKeepItSimpleStupid ].IsHidden = false;
						}
					}
				}
				else if ( gMixLocationValue == "Magnetic Stirrer")
				{
					if ( task.Variables.Contains( EnumVarName.gMSMixMode ) )
						Adjust_Magnetic_Stirrer_Variables( task );

					task.Variables[ EnumVarName.gMixGroup ].IsHidden = false;
					task.Variables[ EnumVarName.gShakerType ].IsHidden = true;
					task.Variables[ EnumVarName.gShakeTime ].IsHidden = true;
					task.Variables[ EnumVarName.gShakeRPM ].IsHidden = true;
					task.Variables[ EnumVarName.gAccelerationTime ].IsHidden = true;
					task.Variables[ EnumVarName.gVortexWaitForCompletion ].IsHidden = true;
					if ( task.Variables.Contains( EnumVarName.gSyringeMixAbove ) )
						task.Variables[ EnumVarName.gSyringeMixAbove ].IsHidden = true;
					if ( task.Variables.Contains(EnumVarName.gSyringeMixFlowRate) )
					{
						task.Variables[EnumVarName.gSyringeMixFlowRate].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixCycles].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixPauseDuration].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushOption].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushStopVol].IsHidden = true;
						task.Variables[EnumVarName.gSyringeMixFlushFlowRate].IsHidden = true;
					}
					if ( task.Variables.Contains( EnumVarName.gSyringeMixWasteGroup ) )
						task.Variables[ EnumVarName.gSyringeMixWasteGroup ].IsHidden = true;

					if ( task.Variables.Contains(EnumVarName.gKeepItSimpleStupid) )
					{
						if ( task.Variables[ EnumVarName.gKeepItSimpleStupid ].IsHidden )
						{
							task.Variables[ EnumVarName.gKeepItSimpleStupid ].Value = "No";
							task.Variables[ EnumVarName.gKeepItSimpleStupid ].IsHidden = false;
						}
					}
				}
			}

               #endregion
               #region gResetModuleOnError and gClassErrorFromPrevious
               // With sample-table relationships in the loaded workflow, "No" is removed from the
               // reset-on-error options and a "No" value becomes "*". Without them, "No" is put
               // back at the front of the list if missing.
               if(task.Variables.Contains(EnumVarName.gResetModuleOnError)) {
				string gResetModuleOnErrorValue = task.Variables[EnumVarName.gResetModuleOnError].StringValue;
				if(AppGlobals.loadedWorkflowHasSampleTableRelationships) {
					task.Variables[EnumVarName.gResetModuleOnError].Data.RemoveAll(
						delegate(string mot) { return mot == "No"; }
						);
					if(task.Variables[EnumVarName.gResetModuleOnError].Value == "No")
						task.Variables[EnumVarName.gResetModuleOnError].Value = "*";
				}
				else {
					if(!task.Variables[EnumVarName.gResetModuleOnError].Data.Contains("No"))
						task.Variables[EnumVarName.gResetModuleOnError].Data.Insert(0, "No");
				}
			}
               #endregion
               #region AdjustDrainRackVariables(task) AdjustAntiDripVariables() RemoveUnusedDeckGroup(task)

               // Final steps of the pass. They run on every call that reaches this point,
               // including ones with no mix location variable, but not after an early return
               // above.
               AdjustDrainRackVariables(task);
			AdjustAntiDripVariables(task);
			RemoveUnusedDeckGroup(task);

			#endregion

			#endregion
		}

		#region MagnetideStirrer


		/// <summary>
		/// Shows the stirrer settings for the current mode. In DEF_MODE the timed and pulse
		/// settings show, with the pulse RPM range and default taken from RpmPulseSettings. Any
		/// other mode shows mix duration and RPM, with ranges from RpmSettings, and hides the pulse
		/// set. Well depth and WFC are always shown.
		/// </summary>
		private static void Adjust_Magnetic_Stirrer_Variables( wfTaskBase task )
		{
			task.Variables[ EnumVarName.gMSMixMode ].IsHidden = false;

			if ( task.Variables[ EnumVarName.gMSMixMode ].Value == MagneticStirrerComms.Settings.DEF_MODE )
			{
				task.Variables[ EnumVarName.gMSTimedDuration ].IsHidden = false;

				task.Variables[ EnumVarName.gMSTimedPulseRPM ].IsHidden = false;
				task.Variables[ EnumVarName.gMSTimedPulseRPM ].LowRange = Convert.ToString( MagneticStirrerComms.RpmPulseSettings.MIN_RPM );
				task.Variables[ EnumVarName.gMSTimedPulseRPM ].HighRange = Convert.ToString( MagneticStirrerComms.RpmPulseSettings.MAX_RPM );
				task.Variables[ EnumVarName.gMSTimedPulseRPM ].DefaultValue = Convert.ToString( MagneticStirrerComms.RpmPulseSettings.DEF_RPM );

				task.Variables[ EnumVarName.gMSTimedPulseMaxRPM ].IsHidden = false;

				task.Variables[ EnumVarName.gMSTimedPulseDuration ].IsHidden = false;
				task.Variables[ EnumVarName.gMSTimedPulseInterval ].IsHidden = false;

				task.Variables[ EnumVarName.gMSMixDuration ].IsHidden = true;
				task.Variables[ EnumVarName.gMSMixRPM ].IsHidden = true;
			}
			else
			{
				task.Variables[ EnumVarName.gMSMixDuration ].IsHidden = false;

				task.Variables[ EnumVarName.gMSMixRPM ].IsHidden = false;
				task.Variables[ EnumVarName.gMSMixRPM ].LowRange = Convert.ToString( MagneticStirrerComms.RpmSettings.MIN_RPM );
				task.Variables[ EnumVarName.gMSMixRPM ].HighRange = Convert.ToString( MagneticStirrerComms.RpmSettings.MAX_RPM );
				task.Variables[ EnumVarName.gMSMixRPM ].DefaultValue = Convert.ToString( MagneticStirrerComms.RpmSettings.DEF_RPM );

				task.Variables[ EnumVarName.gMSTimedDuration ].IsHidden = true;

				task.Variables[ EnumVarName.gMSTimedPulseRPM ].IsHidden = true;
				task.Variables[ EnumVarName.gMSTimedPulseMaxRPM ].IsHidden = true;

				task.Variables[ EnumVarName.gMSTimedPulseDuration ].IsHidden = true;
				task.Variables[ EnumVarName.gMSTimedPulseInterval ].IsHidden = true;
			}

			task.Variables[ EnumVarName.gMSWellDepth ].IsHidden = false;
			task.Variables[ EnumVarName.gMSMixWFC ].IsHidden = false;
		}

		/// <summary>
		/// Hides every stirrer setting but leaves its value, so switching back to the stirrer
		/// restores what was entered.
		/// </summary>
		private static void Hide_Magnetic_Stirrer_Variables( wfTaskBase task )
		{
			task.Variables[ EnumVarName.gMSMixMode ].IsHidden = true;

			task.Variables[ EnumVarName.gMSTimedDuration ].IsHidden = true;
			task.Variables[ EnumVarName.gMSMixDuration ].IsHidden = true;

			task.Variables[ EnumVarName.gMSTimedPulseRPM ].IsHidden = true;
			task.Variables[ EnumVarName.gMSMixRPM ].IsHidden = true;
			task.Variables[ EnumVarName.gMSTimedPulseMaxRPM ].IsHidden = true;

			task.Variables[ EnumVarName.gMSTimedPulseDuration ].IsHidden = true;
			task.Variables[ EnumVarName.gMSTimedPulseInterval ].IsHidden = true;

			task.Variables[ EnumVarName.gMSWellDepth ].IsHidden = true;
			task.Variables[ EnumVarName.gMSMixWFC ].IsHidden = true;
		}


		#endregion

		/// <summary>
		/// Aspirate position is hidden when the aspiration source is not tube-based. That is the
		/// case when a present aux group is not TUBE, or when the input group acts as the input and
		/// is not TUBE. Missing groups count as no reason to hide.
		/// </summary>
		private static void AdjustAspiratePositionVariable(wfTaskBase task)
		{
			if (task.Variables.Contains(EnumVarName.gAspLocationGroup) == false)
				return;

			var grp1 = ( (task.HasAuxGroup == EnumHasGroup.YES) && task.AuxDeckGroup != null && task.AuxDeckGroup.IsType( "TUBE" ) == false );
			var grp2 = ( (task.HasInputGroup == EnumHasGroup.YES) && (task.InputIsType == EnumGroupIs.INPUT_GROUP) && task.InputDeckGroup != null && task.InputDeckGroup.IsType("TUBE") == false );

			task.Variables[ EnumVarName.gAspLocationGroup ].IsHidden = grp1 || grp2;
		}

		/// <summary>
		/// Looks through the task's non-null deck groups for ones whose IsUsed is false.
		/// </summary>
		public static void RemoveUnusedDeckGroup(wfTaskBase task)
		{
			task.DeckGroups.Where(x => x != null).ToList().RemoveAll(x => (x.IsUsed == false));
		}

		/// <summary>
		/// A hidden variable still holding the "*" placeholder is reset to its default, so no
		/// hidden wash field is left unset. A visible "*" is kept for the user to fill in.
		/// </summary>
		public static void CheckWashGroupSettings(wfTaskBase task)
		{
            if ( task.Variables[ EnumVarName.gWashGroup ].IsHidden && task.Variables[ EnumVarName.gWashGroup ].Value == "*" )
                task.Variables[ EnumVarName.gWashGroup ].Value = task.Variables[ EnumVarName.gWashGroup ].DefaultValue;

			if (task.Variables.Contains(EnumVarName.gWashWasteGroup) && task.Variables[EnumVarName.gWashWasteGroup].IsHidden && task.Variables[EnumVarName.gWashWasteGroup].Value == "*")
				task.Variables[EnumVarName.gWashWasteGroup].Value = task.Variables[EnumVarName.gWashWasteGroup].DefaultValue;
		}

		/// <summary>
		/// Same rule as CheckWashGroupSettings, for the prime station group only, and only if the
		/// task has it.
		/// </summary>
		public static void CheckPrimeGroupSettings(wfTaskBase task)
		{
			if (task.Variables.Contains(EnumVarName.gPrimeDestStationGroup) && task.Variables[EnumVarName.gPrimeDestStationGroup].IsHidden && task.Variables[EnumVarName.gPrimeDestStationGroup].Value == "*")
				task.Variables[EnumVarName.gPrimeDestStationGroup].Value = task.Variables[EnumVarName.gPrimeDestStationGroup].DefaultValue;
		}


		/// <summary>
		/// Keeps the aspirate method options in step with whether the input and output racks can be
		/// pierced. A rack with a pierce depth of zero or less withdraws one option. The input
		/// withdraws Piercer_Modes[2] and the output withdraws Piercer_Modes[3], and a value
		/// relying on that option is moved to a remaining one.
		/// </summary>
		public static void AdjustPiercerMode(wfTaskBase task)
		{
			wfDeckGroup dg = null;
			//Get the input group being piercer based on whether its tube or plate etc.
			dg = task.DeckGroupIsType(EnumGroupIs.INPUT_GROUP);
			// Input side. For example, with the input pierce depth 0 and value Piercer_Modes[1],
			// the value becomes Piercer_Modes[3]; a value of Piercer_Modes[2] becomes
			// Piercer_Modes[0]. With no input group, or a depth above 0, the option is added back
			// if missing.
			if (dg != null && dg.CurrentRack.RackClass.DefaultPierceDepth <= 0)
			{
				task.Variables[EnumVarName.gAspMethod].Data.Remove(TaskVariables.Piercer_Modes[2]);
				if (task.Variables[EnumVarName.gAspMethod].Value == TaskVariables.Piercer_Modes[1])
					task.Variables[EnumVarName.gAspMethod].Value = TaskVariables.Piercer_Modes[3];
				else if (task.Variables[EnumVarName.gAspMethod].Value == TaskVariables.Piercer_Modes[2])
					task.Variables[EnumVarName.gAspMethod].Value = TaskVariables.Piercer_Modes[0];
			}
			else
			{
				//Either rack class changed, or at the start. Either way - make sure its there....
				if (!task.Variables[EnumVarName.gAspMethod].Data.Contains(TaskVariables.Piercer_Modes[2]))
					task.Variables[EnumVarName.gAspMethod].Data.Add(TaskVariables.Piercer_Modes[2]);
			}

			//Get the output group being piercer based on whether its tube or plate etc.
			dg = task.DeckGroupIsType(EnumGroupIs.OUTPUT_GROUP);
			// Output side, the mirror of the input step: Piercer_Modes[1] becomes
			// Piercer_Modes[2], and Piercer_Modes[3] becomes Piercer_Modes[0]. If the input step
			// has already moved a value to Piercer_Modes[3], this step can move it on to
			// Piercer_Modes[0].
			if (dg != null && dg.CurrentRack.RackClass.DefaultPierceDepth <= 0)
			{
				task.Variables[EnumVarName.gAspMethod].Data.Remove(TaskVariables.Piercer_Modes[3]);
				if (task.Variables[EnumVarName.gAspMethod].Value == TaskVariables.Piercer_Modes[1])
					task.Variables[EnumVarName.gAspMethod].Value = TaskVariables.Piercer_Modes[2];
				else if (task.Variables[EnumVarName.gAspMethod].Value == TaskVariables.Piercer_Modes[3])
					task.Variables[EnumVarName.gAspMethod].Value = TaskVariables.Piercer_Modes[0];
			}
			else
			{
				//Either rack class changed, or at the start. Either way - make sure its there....
				if (!task.Variables[EnumVarName.gAspMethod].Data.Contains(TaskVariables.Piercer_Modes[3]))
					task.Variables[EnumVarName.gAspMethod].Data.Add(TaskVariables.Piercer_Modes[3]);
			}

			//Hide the wfVar if neither of them can be piercers. This handles on adding the var to the command as well.
			if (!task.Variables[EnumVarName.gAspMethod].Data.Contains(TaskVariables.Piercer_Modes[2]) &&
					!task.Variables[EnumVarName.gAspMethod].Data.Contains(TaskVariables.Piercer_Modes[3]))
				task.Variables[EnumVarName.gAspMethod].IsHidden = true;
		}


		#endregion

		#region VortexMix
		/// <summary>
		/// Group and type changes are applied only when the rack class supports at least one shaker
		/// type. ManageListData returns false after setting safe speed limits otherwise.
		/// </summary>
		private static void AdjustVortexVariables(wfTaskBase task)
		{
			if (ManageListData(task))
			{
				ManageGroupChange(task);
				ManageTypeChange(task);
			}
		}

		/// <summary>
		/// Rebuilds the shaker type list from the output rack class. A type is offered only when
		/// its max, recommended and minimum RPM are all above zero. Returns false when neither type
		/// qualifies.
		/// The type, speed and wait settings are those Vortex Mix sets (MIX_TYPE, MIX_SPEED,
		/// WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING); no task sets gShakerType and the like.
		/// </summary>
		public static bool ManageListData(wfTaskBase task)
		{
			try
			{
				// Read before the list is rebuilt, so a value forced to the first allowed type
				// below is still seen as a type change.
				var prevGivenVortexType = task.Variables[EnumVarName.MIX_TYPE].Value;

				var rc = SysData.UofW.RackClasses.GetSingle(task.OutputDeckGroup.RackClassID);


				var datString = "";
				var types = new List<string>();
				// Each type needs all three of its rack-class RPM values above zero; the 4 Pin
				// values come from the _7506 fields. For example, max 2000, recommended 800,
				// minimum 200 with the _7506 fields zero gives only "2 Pin", so the list becomes
				// "2 Pin".
				var rackClassSupports_2PinVortex = rc.MechanicalMaxRpm > 0 &&
												   rc.RecommendedRpm > 0 && 
												   rc.MinimumRpm > 0;
				var rackClassSupports_4PinVortex = rc.MechanicalMaxRpm_7506 > 0 && 
												   rc.RecommendedRpm_7506 > 0 && 
												   rc.MinimumRpm_7506 > 0;

				if (rackClassSupports_2PinVortex == true)
					types.Add("2 Pin");

				if (rackClassSupports_4PinVortex == true)
					types.Add("4 Pin");

				if (types.Count == 0)
				{
					SetRangeValuesToSafeDefaults(task);

					return false;// there are no rack types that support vortexMix and hence the shake methods need not be modified.
				}

				// Builds the pipe-separated list, for example "2 Pin|4 Pin" once the trailing pipe
				// is trimmed.
				for (var i = 0; i < types.Count; i++)
                    datString += types[i].ToString() + "|";

				datString = datString.TrimEnd('|');


				task.Variables[EnumVarName.MIX_TYPE].ListData = datString;

				// A default or value the rack no longer supports becomes the first allowed type,
				// which is "2 Pin" whenever that type is allowed.
				if ( !types.Contains( task.Variables[ EnumVarName.MIX_TYPE ].DefaultValue ) )
					task.Variables[ EnumVarName.MIX_TYPE ].DefaultValue = types[ 0 ];

				if ( !types.Contains( task.Variables[ EnumVarName.MIX_TYPE ].Value ) )
					task.Variables[ EnumVarName.MIX_TYPE ].Value = types[ 0 ];

				// 4 Pin allows only waiting for completion, so the option is locked to "Yes"; 2
				// Pin offers "Yes|No" and keeps the current value.
				if (task.Variables[EnumVarName.MIX_TYPE].Value == "4 Pin")
				{
					task.Variables[ EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING ].ListData = "Yes";
					task.Variables[ EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING ].Value = "Yes";
					task.Variables[ EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING ].DefaultValue = "Yes";
				}
				else
                {
                    task.Variables[EnumVarName.WAIT_FOR_MIX_TO_COMPLETE_BEFORE_CONTINUING].ListData = "Yes|No";
                }

				// let's see if the user changed the vortext mix shaking type
				if ( prevGivenVortexType != task.Variables[ EnumVarName.MIX_TYPE ].Value )
				{
					//            CHECK COMPATIBILITY

					rc = daltaRa.Database.UofW.UofWork.RackClasses.GetSingle(task.vortexMix_CurrentlySelectedRackClass);
					// A compatible rack gets the speed range and default from the output group.
					// With no rack class and a low range below 1, the safe defaults are used
					// instead. In other cases the range is left as it is.
					if ( (rc != null) && rc.IsCompatibleWithVortexType( task.Variables[ EnumVarName.MIX_TYPE ].Value ) )
					{
						// adjust Range values and safe defaults
						task.Variables[ EnumVarName.MIX_SPEED ].LowRange	 = task.GetMinimumRPM(task.OutputDeckGroup);
						task.Variables[ EnumVarName.MIX_SPEED ].HighRange	 = task.GetMechanicalMaxRPM(task.OutputDeckGroup);
						task.Variables[ EnumVarName.MIX_SPEED ].DefaultValue = task.GetRecommendedRPM(task.OutputDeckGroup);
					}
					else if ( (rc == null) && ( Convert.ToInt32( task.Variables[ EnumVarName.MIX_SPEED ].LowRange ) < 1 ) )
					{
						SetRangeValuesToSafeDefaults(task);
					}

					// save edits to edit data
					task.VortexEditData().m_oldType = prevGivenVortexType;
					task.VortexEditData().m_newType = task.Variables[ EnumVarName.MIX_TYPE ].Value;
					if ( task.VortexEditData().m_outputDeckGroupChanged == false )
					{
						task.VortexEditData().m_typeChanged = true;
						task.VortexEditData().m_oldRackClass = (rc == null) ? task.OutputDeckGroup.RackClassID : rc.ClassID;
						task.VortexEditData().m_newRackClass = (rc == null) ? task.OutputDeckGroup.RackClassID : rc.ClassID;
					}
				}
			}
			catch (System.Exception e)
			{
				// Wraps any failure with the method name; AdjustTaskVariables catches it and
				// reports it.
				throw new System.Exception("ERROR in ManageListData():\n" + e.Message);
			}

			return true; // we have handled the variable Type by adjusting their default and ranges. 
		}

		/// <summary>
		/// Acts only when the edit record says the output group changed. With no new type, or a
		/// recommended RPM of 0 for the new type and rack class, only the safe speed limits are
		/// set. Otherwise the new type's defaults are applied through UpdateSettings.
		/// </summary>
		public static void ManageGroupChange(wfTaskBase task)
		{
			try
			{
				// Use previously saved edits to edit settings accordingly
				if (task.VortexEditData().m_outputDeckGroupChanged)
				{
					if (task.VortexEditData().m_newType.Length == 0)
					{
						SetRangeValuesToSafeDefaults(task);
						return;
					}
					var newType = task.VortexEditData().m_newType;
					var newRackClass = task.VortexEditData().m_newRackClass;
					var newDefaultRecommendedRPM = Convert.ToInt32(task.GetRecommendedRPM(newType, newRackClass));

					if (newDefaultRecommendedRPM == 0)
					{
						SetRangeValuesToSafeDefaults(task);
						return;
					}

					UpdateSettings(task, newDefaultRecommendedRPM, newType);
				}
			}
			catch (Exception e)
			{
				throw new System.Exception("ERROR in ManageGroupChange():\n" + e.Message);
			}
		}

		/// <summary>
		/// Acts on a recorded type change. It works out whether the user had kept the old type's
		/// defaults, resets all settings to the new type's defaults if so, and otherwise updates
		/// only the untouched settings. It asks for speed again when the kept speed may not suit
		/// the new type.
		/// </summary>
		public static void ManageTypeChange(wfTaskBase task)
		{
			try
			{
				// Use previously saved edits to edit settings accordingly
				if (task.VortexEditData().m_typeChanged)
				{
					// A recommended RPM of 0 for the output group means no usable default, so only
					// the safe limits are set.
					int newDefaultRecommendedRPM = Convert.ToInt32(task.GetRecommendedRPM(task.OutputDeckGroup));

					if (newDefaultRecommendedRPM == 0)
					{
						SetRangeValuesToSafeDefaults(task);
						return;
					}

					// 4 Pin must wait for completion, so the option is locked as in
					// ManageListData.
					if ( task.VortexEditData().m_newType == "4 Pin" )
					{
						task.Variables[ EnumVarName.gVortexWaitForCompletion ].ListData = "Yes";
						task.Variables[ EnumVarName.gVortexWaitForCompletion ].Value = "Yes";
						task.Variables[ EnumVarName.gVortexWaitForCompletion ].DefaultValue = "Yes";
					}

					var wasUserSettingsInitialSettings_MixTime = task.VortexEditData().m_previousEditorMixTime;
					var wasUserSettingsInitialSettings_Speed = task.VortexEditData().m_previousEditorSpeed;
					var wasUserSettingsInitialSettings_MinAccelTime = task.VortexEditData().m_previousEditorMinAccelerationTime;

					// The old type's defaults, used to decide which values the user kept. For
					// example, old type "2 Pin" gives mix time 0, acceleration 2 and speed equal
					// to the recommended RPM for the old type and rack class.
					var modesSafeMixTime = DEFAULT.MIX_TIME;
					var modesSafeSpeedValue = Convert.ToInt32( task.GetRecommendedRPM( task.VortexEditData().m_oldType, task.VortexEditData().m_oldRackClass ) );
					var modesSafeMinAccelTime = DEFAULT.MIN_ACCELERATION_TIME;

					// if Recommended RPM is 0 for givenType, 
					//  we cant input a safe Speed variable value and so will destroy the acceleration time and mix time var values
					//	and so we just leave because there is nothing we can nicely do.
					if (modesSafeSpeedValue == 0)
						return;

					if ( task.VortexEditData().m_oldType == "4 Pin" )
					{
						modesSafeMixTime = DEFAULT._MIX_TIME_4PIN;
						modesSafeMinAccelTime = DEFAULT._MIN_ACCELERATION_TIME_4PIN;
					}

					// DID USER CHANGE SETTINGS?
					//	if they changed nothing, set everything to defaults
					var userChagnedNothing = (wasUserSettingsInitialSettings_MixTime == modesSafeMixTime &&
												    wasUserSettingsInitialSettings_Speed == modesSafeSpeedValue &&
												    wasUserSettingsInitialSettings_MinAccelTime == modesSafeMinAccelTime);

					var settingsDidntChange = (wasUserSettingsInitialSettings_MixTime == 0 &&
										 wasUserSettingsInitialSettings_Speed == 0 &&
										 wasUserSettingsInitialSettings_MinAccelTime == 0);

					if (userChagnedNothing || settingsDidntChange)
					{
						UpdateSettings(task, newDefaultRecommendedRPM, task.VortexEditData().m_newType);
					}
					else
					{
						// SETTINGS ARE ALREAY EDITTED.
						//  if Accell time wasnt edited and range is the new and safer default, adjust it.
						//  if Mixtime wasnt eddited, modify it
						//  We try to not change speed because its less safe. if speed was edited, the user has to set it again.

						// notify user if any settings were changed, for each setting being updated.
						var varsUserNeedsToUpdate = new List<string>();

						// TIME
						if ( wasUserSettingsInitialSettings_MixTime == modesSafeMixTime )
						{
							task.Variables[EnumVarName.gShakeTime].IntegerValue = DEFAULT.GetDefaultMixTime(task.VortexEditData().m_newType);
						}


						// RPM
						if ( wasUserSettingsInitialSettings_Speed != modesSafeSpeedValue )
						{
							task.Variables[ EnumVarName.gShakeRPM ].Value = "*";
							varsUserNeedsToUpdate.Add( task.Variables[ EnumVarName.gShakeRPM ].Label );
						}
						else
						{
							task.Variables[ EnumVarName.gShakeRPM ].IntegerValue = Convert.ToInt32( task.GetRecommendedRPM(task.VortexEditData().m_newType, task.OutputDeckGroup.RackClassID) );
						}

						// RANGE
						task.Variables[EnumVarName.gShakeRPM].LowRange = task.GetMinimumRPM(task.OutputDeckGroup);
						task.Variables[EnumVarName.gShakeRPM].HighRange = task.GetMechanicalMaxRPM(task.OutputDeckGroup);



						// ACCELLERATION TIME
						if ( wasUserSettingsInitialSettings_MinAccelTime == modesSafeMinAccelTime )
						{
							task.Variables[EnumVarName.gAccelerationTime].IntegerValue = DEFAULT.GetDefaultAccellerationTime(task.VortexEditData().m_newType);
						}

						CreateMessageToInformUserOfVarsThatNeedToBeUpdated(varsUserNeedsToUpdate, task);
					}
				}
			}
			catch (Exception e)
			{
				throw new System.Exception("ERROR in ManageTypeChange():\n" + e.Message);
			}
		}

		/// <summary>
		/// Sets speed to the given RPM and applies the type's fixed defaults. "2 Pin" sets mix time
		/// 0, acceleration 2 and wait "No"; "4 Pin" sets 0, 2 and "Yes". Any other type changes
		/// only the speed.
		/// </summary>
		private static void UpdateSettings(wfTaskBase task, int newDefaultRecommendedRPM, string newType)
		{
			try
			{
				task.Variables[EnumVarName.gShakeRPM].IntegerValue = newDefaultRecommendedRPM;
				if (newType == "2 Pin")
				{
					task.Variables[EnumVarName.gShakeTime].IntegerValue = DEFAULT.MIX_TIME;
					task.Variables[EnumVarName.gAccelerationTime].IntegerValue = DEFAULT.MIN_ACCELERATION_TIME;
					task.Variables[EnumVarName.gVortexWaitForCompletion].Value = "No";
				}
				else if (newType == "4 Pin")
				{
					task.Variables[EnumVarName.gShakeTime].IntegerValue = DEFAULT._MIX_TIME_4PIN;
					task.Variables[EnumVarName.gAccelerationTime].IntegerValue = DEFAULT._MIN_ACCELERATION_TIME_4PIN;
					task.Variables[EnumVarName.gVortexWaitForCompletion].Value = "Yes";
				}
			}
			catch (Exception e)
			{
				throw new System.Exception("ERROR in UpdateSettings():\n" + e.Message);
			}
		}

		/// <summary>
		/// Writes the fixed limits as strings onto the vortex speed: low "120", high "1000" and
		/// default "300". The current value is not touched.
		/// </summary>
		private static void SetRangeValuesToSafeDefaults(wfTaskBase task)
		{
			task.Variables[EnumVarName.MIX_SPEED].LowRange   = string.Format("{0}", DEFAULT.__SAFE_MIN_RPM);
			task.Variables[EnumVarName.MIX_SPEED].HighRange  = string.Format("{0}", DEFAULT.__SAFE_MAX_RPM);
			task.Variables[EnumVarName.MIX_SPEED].DefaultValue = string.Format("{0}", DEFAULT.__SAFE_RECOMMENDED_RPM);
		}

		/// <summary>
		/// Builds a bullet line per label and stores the message in the edit record; an empty list
		/// leaves any earlier message unchanged. For example, ["Speed"] produces "• Speed\n" inside
		/// the notice.
		/// </summary>
		private static void CreateMessageToInformUserOfVarsThatNeedToBeUpdated(List<string> varsUserNeedsToUpdate, wfTaskBase task)
		{
			try
			{
				if (varsUserNeedsToUpdate.Count > 0)
				{
					var varsNotChangedReport = "";
					for (int i = 0; i < varsUserNeedsToUpdate.Count; i++)
					{
						varsNotChangedReport += ("• " + varsUserNeedsToUpdate[i] + "\n");
					}

					var message = string.Format("DEFAULT VORTEX SETTINGS UPDATE\n\nPlease update the following settings:\n{0}\n\n", varsNotChangedReport);
					task.VortexEditData().m_msgToShowToUser = message;
				}
			}
			catch (Exception e)
			{
				throw new System.Exception("ERROR in CreateMessageToInformUserOfVarsThatNeedToBeUpdated():\n" + e.Message);
			}
		}

		#endregion

		#region General Variables Help

		/// <summary>
		/// Returns why the tool cannot wash the piercer in the wash station, or String.Empty if it
		/// can. The tool type is checked first, so a µSPEed or Luer syringe is refused even before
		/// the long-needle test. The text becomes a list option in the wash section, so any change
		/// to it shows up in the editor.
		/// </summary>
		public static string AllowPiercerWash(ToolData.EnumToolType tasksToolType, ref DbToolClass tasksToolClass)
		{
			switch ( tasksToolType )
			{
				case ToolData.EnumToolType.SYRINGE_USPEED:
					return ( "//Cannot wash the piercer with a µSPEed Syringe in the Wash Station." );
				case ToolData.EnumToolType.LUER_SYRINGE:
					return ( "//Cannot wash the piercer with a Luer Syringe in the Wash Station." );
				default:
					break;
			}


			if ( tasksToolClass.HasLongNeedle() )
				return ( "//Cannot wash the piercer with a Long Reach Needle Syringe in the Wash Station." );


			return String.Empty;
		}

		#endregion
	}
}
