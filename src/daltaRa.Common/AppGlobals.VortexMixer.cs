using System;
using System.Collections.Generic;
using System.Linq;

namespace daltaRa.Common
{
    public static partial class AppGlobals
    {
        /// <summary>
        /// The vortex mixers of the deck and of the workflow, by bay (deck position 0 to 15): the
        /// mixer class, serial number and accessory address at each bay, the rack each mixer
        /// carries, and the state of each accessory address. A mixer of span n occupies its bay
        /// and the n - 1 bays after it.
        /// </summary>
        public static class VortexMixer
        {
            public const int BAYS = 16;
            public const int MAX_VORTEX_MIXERS = 4;

            private static readonly string[] m_overRackIds = NewBays();
            private static readonly string[] m_vortexClasses = NewBays();
            private static readonly string[] m_serials = NewBays();
            private static readonly int[] m_accessoryAddresses = Enumerable.Repeat(-1, BAYS).ToArray();
            private static readonly int[] m_types = new int[BAYS];
            private static readonly int[] m_stdRacks = new int[BAYS];
            private static List<int> m_deckPositions = new List<int>();
            private static List<short> m_workflowMixers = new List<short>();

            /// <summary>
            /// The workflow needs a vortex mixer (set while it is checked).
            /// </summary>
            public static bool workflowRequiresVortexMixer = false;

            /// <summary>
            /// By accessory address (1 to MAX_VORTEX_MIXERS): 1 while the mixer runs, -1 otherwise.
            /// </summary>
            public static int[] running = Enumerable.Repeat(-1, MAX_VORTEX_MIXERS + 1).ToArray();

            /// <summary>
            /// By accessory address: the firmware version the mixer reported, "" before it is read.
            /// </summary>
            public static string[] firmwareVersion = Enumerable.Repeat(string.Empty, MAX_VORTEX_MIXERS + 1).ToArray();

            public static CommsErrorManager cem = null;

            private static string[] NewBays()
            {
                return Enumerable.Repeat(string.Empty, BAYS).ToArray();
            }

            private static bool IsBay(int bay)
            {
                return bay >= 0 && bay < BAYS;
            }

            public static int MaxVortexMixers()
            {
                return MAX_VORTEX_MIXERS;
            }

            #region Racks over the mixers

            /// <summary>
            /// Records the rack (class ID) carried by the mixer at a bay.
            /// </summary>
            public static void AddEntry(int bay, string rackClassId)
            {
                if (IsBay(bay)) m_overRackIds[bay] = rackClassId ?? string.Empty;
            }

            public static string GetOverRackClassID(int bay)
            {
                return IsBay(bay) ? m_overRackIds[bay] : string.Empty;
            }

            /// <summary>
            /// Number of mixers carrying a rack.
            /// </summary>
            public static int Count()
            {
                return m_overRackIds.Count(id => id != string.Empty);
            }

            public static bool HasEntries()
            {
                return Count() > 0;
            }

            public static string[] GetRackIds()
            {
                return (string[])m_overRackIds.Clone();
            }

            public static void SetRackIds(string[] rackIds)
            {
                for (int i = 0; i < BAYS; i++)
                    m_overRackIds[i] = rackIds != null && i < rackIds.Length && rackIds[i] != null ? rackIds[i] : string.Empty;
            }

            #endregion

            #region Mixers on the deck

            public static int[] GetDeckPositions()
            {
                return m_deckPositions.ToArray();
            }

            public static void SetDeckPositions(IEnumerable<int> deckPositions)
            {
                m_deckPositions = deckPositions == null ? new List<int>() : new List<int>(deckPositions);
            }

            public static int[] GetInstalledDeckPositions()
            {
                return m_deckPositions.ToArray();
            }

            public static bool IsInstalledAtBay(int bay)
            {
                return m_deckPositions.Contains(bay);
            }

            /// <summary>
            /// Records the class of the mixer found at a bay; the bay then holds a mixer.
            /// </summary>
            public static void AddVortexClass(string vortexClassId, int bay)
            {
                if (!IsBay(bay)) return;
                m_vortexClasses[bay] = vortexClassId ?? string.Empty;
                if (!m_deckPositions.Contains(bay)) m_deckPositions.Add(bay);
            }

            public static string GetVortexClassByBay(int bay)
            {
                return IsBay(bay) ? m_vortexClasses[bay] : string.Empty;
            }

            public static void AddSerial(string serialNumber, int bay)
            {
                if (IsBay(bay)) m_serials[bay] = serialNumber ?? string.Empty;
            }

            /// <summary>
            /// The bay whose mixer has this serial number, or -1.
            /// </summary>
            public static int GetBayIndexFromSerial(int serialNumber)
            {
                for (int bay = 0; bay < BAYS; bay++)
                {
                    int serial;
                    if (int.TryParse(m_serials[bay], out serial) && serial == serialNumber) return bay;
                }
                return -1;
            }

            public static void AddAccessoryAddress(int bay, int accessoryAddress)
            {
                if (IsBay(bay)) m_accessoryAddresses[bay] = accessoryAddress;
            }

            /// <summary>
            /// Accessory address of the mixer at a bay, or -1.
            /// </summary>
            public static int GetAccessoryAddressByBay(int bay)
            {
                return IsBay(bay) ? m_accessoryAddresses[bay] : -1;
            }

            public static int GetBayNumFromAccessoryAddress(int accessoryAddress)
            {
                return Array.IndexOf(m_accessoryAddresses, accessoryAddress);
            }

            public static string GetSerialByAccessoryAddress(int accessoryAddress)
            {
                int bay = GetBayNumFromAccessoryAddress(accessoryAddress);
                return bay < 0 ? string.Empty : m_serials[bay];
            }

            public static string GetClassByAccessoryAddress(int accessoryAddress)
            {
                int bay = GetBayNumFromAccessoryAddress(accessoryAddress);
                return bay < 0 ? string.Empty : m_vortexClasses[bay];
            }

            /// <summary>
            /// In offline mode every mixer carrying a rack gets the next accessory address.
            /// </summary>
            public static void MakeAccessoryAddressesForDemoMode()
            {
                short address = 1;
                var mixers = new List<short>();
                for (int bay = 0; bay < BAYS && address <= MAX_VORTEX_MIXERS; bay++)
                {
                    if (m_overRackIds[bay] == string.Empty) continue;
                    m_accessoryAddresses[bay] = address;
                    mixers.Add(address++);
                }
                SetWorkflowVortexMixers(mixers);
            }

            public static void SetWorkflowVortexMixers(List<short> accessoryAddresses)
            {
                m_workflowMixers = accessoryAddresses == null ? new List<short>() : new List<short>(accessoryAddresses);
            }

            public static List<short> GetWorkflowVortexMixers()
            {
                return new List<short>(m_workflowMixers);
            }

            #endregion

            #region Types

            /// <summary>
            /// Mixer type ("2 Pin", "4 Pin") of a mixer class.
            /// </summary>
            public static string GetVortexType(string vortexClassId)
            {
                if (vortexClassId == RackIds.VORTEX_MIXER_2_PIN) return "2 Pin";
                if (vortexClassId == RackIds.VORTEX_MIXER_4_PIN) return "4 Pin";
                return string.Empty;
            }

            /// <summary>
            /// Span (in bays) of a mixer type: the number in "4 Pin"; 0 when there is none.
            /// </summary>
            public static int GetVortexMatSpanByType(string vortexType)
            {
                int span;
                string first = (vortexType ?? string.Empty).Trim().Split(' ')[0];
                return int.TryParse(first, out span) ? span : 0;
            }

            public static string GetVortexClassByMatSpan(int matSpan)
            {
                if (matSpan == 2) return RackIds.VORTEX_MIXER_2_PIN;
                if (matSpan == 4) return RackIds.VORTEX_MIXER_4_PIN;
                return string.Empty;
            }

            /// <summary>
            /// Records that the workflow uses a mixer of this span at a bay.
            /// </summary>
            public static void AddType(int bay, int matSpan)
            {
                if (IsBay(bay)) m_types[bay] = matSpan;
            }

            /// <summary>
            /// Records the span of a rack the workflow uses at a bay.
            /// </summary>
            public static void AddStdRack(int bay, int matSpan)
            {
                if (IsBay(bay)) m_stdRacks[bay] = matSpan;
            }

            /// <summary>
            /// Span (in bays) of the mixer at a bay.
            /// </summary>
            public static int GetVortexMatSpanFromPosition_AsInt(int bay)
            {
                return IsBay(bay) ? MixerSpan(bay) : 0;
            }

            private static int MixerSpan(int bay)
            {
                if (m_types[bay] > 0) return m_types[bay];
                return GetVortexMatSpanByType(GetVortexType(m_vortexClasses[bay]));
            }

            /// <summary>
            /// Checks that the mixers fit the deck and that no rack stands on the bays a mixer
            /// covers. installedRacks holds, per bay, "class║position║name║description║span" of
            /// the rack there (or ""). Racks at a mixer's own bay are the racks it carries; with
            /// racksAllowedOver 0 they may be no wider than the mixer. Returns the first problem
            /// as a "&lt;point&gt;" line, or "" when all is well; vortexPosition then tells where,
            /// and rackPositionCausingError is the bay of the rack in the way (-1 for none).
            /// </summary>
            public static string ValidatePositions(string[] installedRacks, ref string vortexPosition, ref int rackPositionCausingError, int racksAllowedOver)
            {
                vortexPosition = string.Empty;
                rackPositionCausingError = -1;
                var rackSpans = new int[BAYS];
                var rackNames = NewBays();
                for (int bay = 0; bay < BAYS; bay++)
                {
                    rackSpans[bay] = m_stdRacks[bay];
                    string[] fields = installedRacks != null && bay < installedRacks.Length && !string.IsNullOrEmpty(installedRacks[bay]) ? installedRacks[bay].Split('║') : null;
                    if (fields == null || fields.Length < 5) continue;
                    int span;
                    if (int.TryParse(fields[4], out span)) rackSpans[bay] = Math.Max(rackSpans[bay], span);
                    rackNames[bay] = fields[2];
                }

                var mixers = Enumerable.Range(0, BAYS).Where(b => m_types[b] > 0 || m_deckPositions.Contains(b)).ToList();
                foreach (int bay in mixers)
                {
                    int span = Math.Max(1, MixerSpan(bay));
                    if (bay + span > BAYS)
                        return string.Format("<point>Vortex mixers cannot be installed at deck position {0}: a {1} Pin mixer needs {1} deck positions.", bay + 1, span);
                    foreach (int other in mixers)
                    {
                        if (other > bay && other < bay + span)
                        {
                            vortexPosition = string.Format("Vortex Mixer at deck position {0}", bay + 1);
                            return string.Format("<point>The Vortex Mixers at deck positions {0} and {1} overlap.", bay + 1, other + 1);
                        }
                    }
                    for (int rack = 0; rack < BAYS; rack++)
                    {
                        if (rackSpans[rack] <= 0 || mixers.Contains(rack)) continue;
                        bool onCoveredBay = rack > bay && rack < bay + span;
                        bool overhangs = rack < bay && rack + rackSpans[rack] > bay;
                        if (!onCoveredBay && !overhangs) continue;
                        rackPositionCausingError = rack;
                        vortexPosition = string.Format("{0} at deck position {1} interferes with the Vortex Mixer at deck position {2}", rackNames[rack] == string.Empty ? "The rack" : rackNames[rack], rack + 1, bay + 1);
                        return string.Format("<point>The rack at deck position {0} is in the way of the Vortex Mixer at deck position {1}.", rack + 1, bay + 1);
                    }
                    if (racksAllowedOver == 0 && rackSpans[bay] > span)
                    {
                        rackPositionCausingError = bay;
                        vortexPosition = string.Format("{0} at deck position {1} is wider than its Vortex Mixer", rackNames[bay] == string.Empty ? "The rack" : rackNames[bay], bay + 1);
                        return string.Format("<point>The rack at deck position {0} is wider than the Vortex Mixer under it.", bay + 1);
                    }
                }
                return string.Empty;
            }

            #endregion

            #region Reset

            public static void ResetBays() { m_deckPositions.Clear(); }
            public static void ResetAccessories() { for (int i = 0; i < BAYS; i++) m_accessoryAddresses[i] = -1; }
            public static void ResetRunning() { for (int i = 0; i < running.Length; i++) running[i] = -1; }
            public static void ResetSerials() { for (int i = 0; i < BAYS; i++) m_serials[i] = string.Empty; }
            public static void ResetVortexClasses() { for (int i = 0; i < BAYS; i++) m_vortexClasses[i] = string.Empty; }
            public static void ResetTypes() { Array.Clear(m_types, 0, BAYS); }
            public static void ResetStdRacks() { Array.Clear(m_stdRacks, 0, BAYS); }
            public static void ResetFirmwareVersion() { for (int i = 0; i < firmwareVersion.Length; i++) firmwareVersion[i] = string.Empty; }

            /// <summary>
            /// Forgets the workflow's mixers; with resetDeck also the mixers found on the deck.
            /// </summary>
            public static void ResetAll(bool resetDeck)
            {
                for (int i = 0; i < BAYS; i++) m_overRackIds[i] = string.Empty;
                m_workflowMixers.Clear();
                ResetTypes();
                ResetStdRacks();
                ResetRunning();
                ResetFirmwareVersion();
                Graphics.Reset();
                cem = null;
                workflowRequiresVortexMixer = false;
                if (!resetDeck) return;
                ResetBays();
                ResetAccessories();
                ResetSerials();
                ResetVortexClasses();
            }

            #endregion

            /// <summary>
            /// True when a mixer of the workflow reported a firmware version that is not a version
            /// number (its replies cannot be trusted).
            /// </summary>
            public static bool BadFirmwareBeingUsed()
            {
                foreach (short address in m_workflowMixers)
                {
                    if (address < 0 || address >= firmwareVersion.Length || firmwareVersion[address] == string.Empty) continue;
                    Version v;
                    if (!Version.TryParse(firmwareVersion[address].Trim().TrimStart('V', 'v'), out v)) return true;
                }
                return false;
            }

            public static void PrintAllData()
            {
                for (int bay = 0; bay < BAYS; bay++)
                {
                    if (m_overRackIds[bay] == string.Empty && m_vortexClasses[bay] == string.Empty) continue;
                    SysDebug.WriteDebugInfo(string.Format("Vortex Mixer bay {0}: class {1}, serial {2}, address {3}, over rack {4}, installed {5}",
                        bay, m_vortexClasses[bay], m_serials[bay], m_accessoryAddresses[bay], m_overRackIds[bay], IsInstalledAtBay(bay)));
                }
            }

            /// <summary>
            /// Bays where the deck scan saw a rack on a mixer, for drawing.
            /// </summary>
            public static class Graphics
            {
                private static readonly List<int> m_bays = new List<int>();

                public static void AddEntry(int bay)
                {
                    if (!m_bays.Contains(bay)) m_bays.Add(bay);
                }

                public static void Reset()
                {
                    m_bays.Clear();
                }

                public static bool IsInstalledAtBay(int bay)
                {
                    return m_bays.Contains(bay);
                }

                public static string[] GetStringArrayOfVortexMixerPositions()
                {
                    return m_bays.Select(b => b.ToString()).ToArray();
                }
            }

            /// <summary>
            /// Collects the communication errors of mixers with bad firmware, so that they are
            /// reported once, after the run, instead of one by one.
            /// </summary>
            public class CommsErrorManager
            {
                private readonly Dictionary<string, int> m_errors = new Dictionary<string, int>();

                public CommsErrorManager(string command)
                {
                    Update(command);
                }

                public void Update(string command)
                {
                    int count;
                    m_errors.TryGetValue(command ?? string.Empty, out count);
                    m_errors[command ?? string.Empty] = count + 1;
                }

                /// <summary>
                /// The failed commands with their counts, for the audit trail.
                /// </summary>
                public string GetCommsErrorMsg()
                {
                    return "Vortex Mixer communication errors: " + string.Join(", ", m_errors.Select(e => string.Format("{0} x{1}", e.Key, e.Value)));
                }

                /// <summary>
                /// The error to end the run with, or "" when there was none.
                /// </summary>
                public string GetErrorMsg()
                {
                    if (m_errors.Count == 0) return string.Empty;
                    return GetCommsErrorMsg() + ". The Vortex Mixer firmware must be updated.";
                }
            }
        }
    }
}
