/*
 * Finds which rack class sits in each of the 16 front deck bays by driving the sampler foot along
 * the deck and reading each rack's RFID tag, then writes the result to the database and the deck
 * graphic. The public StartRackScan(bool, ...) resets the vortex mixer bookkeeping and calls the
 * sweeping overload. That overload fills the static scannedRacks list and returns the accessory
 * racks it passed. If accessories were found, ScanForFrontDeckAccessoryRacks lowers the foot over
 * each vortex mixer bay to read the rack sitting on it, and the results are checked against the
 * mixer layout. The methods share the static scannedRacks, thisRFID, aborted and scanSpeed, plus
 * the instance field sr, which the decoding helpers read. Outcomes go back to the caller as
 * strings such as "", "rescan", "cancelled", an error text or "#class:pos" entries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using TelroLix.Core;
using daltaRa.Database;
using daltaRa.Sampler;
using daltaRa.Common;
using static daltaRa.Common.ToolData;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.CSPopup;
using daltaRa.Data;

namespace daltaRa.Commands
{
    /// <summary>
    /// One instance is shared through Instance. Most of the scan state is static, so it outlives an
    /// instance that is replaced through the Instance setter.
    /// </summary>
    public class ScanRacksCommands : CommandBase, IDisposable
    {
        #region helper classes

        /// <summary>
        /// Result of GetSerialNumber. During a workflow run, NOT_RETRIEVED for a class above 7000
        /// parks the foot and aborts the sweep.
        /// </summary>
        enum serial_num_status
        {
            RETRIEVED,
            NOT_RETRIEVED
        }

        /// <summary>
        /// Returned by SetRackRFID. Only NOT_IN_DATABASE changes the flow of the sweep: the polling
        /// path parks the foot and returns, and the stepping path moves on to the next bay.
        /// </summary>
        private enum RFID_Status
        {
            UNKNOWN = 0,
            OK = 1,
            NO_DATA_FROM_SAMPLER = 2,
            NOT_IN_DATABASE = 3
        }

        private delegate void CleanupCallback();
        #endregion;

        /// <summary>
        /// Set by each sweep and read again by UpdateRacks, which drives toward scanEnd_X when it
        /// meets an unidentified rack.
        /// </summary>
        private float scanStart_X;
        private float scanEnd_X;
        /// <summary>
        /// Distance in mm from a bay's left edge to the point where its tag is read. Bay n
        /// (0-based) is read at n * BAY_WIDTH + 3.48, so bay 3 is read at X = 168.48.
        /// </summary>
        private const float DEFAULT_RFID_X_OFFSET = 3.48f;
        /// <summary>
        /// Width of one deck bay in mm. Dividing an X position by it gives the bay index, and 16
        /// bays span 880 mm, which matches the sweep's end X.
        /// </summary>
        private const float BAY_WIDTH = 55f;
        /// <summary>
        /// Sentinel result from ScanForRackOnVortexMixer. StartRackScan tests for it with Contains
        /// and returns "" when it is present.
        /// </summary>
        private const string ABORT_BUTTON_PRESSED = "Abort_Button_Pressed";
        /// <summary>
        /// Last RFID response read during a sweep. GetRackClassFromRFIDResponse and SetRackRFID
        /// decode this field rather than a parameter, so it must be assigned just before they are
        /// called.
        /// </summary>
        private SamplerResponse sr;
        private AuditTrailsService _auditTrailService = new AuditTrailsService();

        /// <summary>
        /// Holds the "does not exist" text for the last tag whose class is missing from the
        /// database. It stays empty when every scanned class was known.
        /// </summary>
        public string rackClassDoesNotExistMsg = "";

        /// <summary>
        /// One DbRack per deck slot, indexed by the 0-based deck position. ResetRacks rebuilds it
        /// with 23 entries at the start of each sweep, and SaveUpdatedRacks persists it.
        /// </summary>
        public static List<daltaRa.Database.DbRack> scannedRacks = new List<DbRack>();
        /// <summary>
        /// Scratch record for the tag being decoded. Its Index is 1-based, and the stepping loop
        /// uses Index together with MatSpan to find the next bay to read.
        /// </summary>
        private static RFID thisRFID = new RFID();
        /// <summary>
        /// Speed for the continuous X drive. The sweep overload sets it to 50 or 70 whatever speed
        /// the caller passes in.
        /// </summary>
        private static float scanSpeed = 0;
        /// <summary>
        /// Set by AbortScan and AbortScanAccessories and cleared before each sweep's loops start.
        /// Both the polling loop and the stepping loop stop when it is set.
        /// </summary>
        private static bool aborted = false;
        /// <summary>The abort button stops the sweep through this name.</summary>
        public static bool abortedByUser { get { return aborted; } set { aborted = value; } }
        /// <summary>
        /// Copies of the mixer deck indexes and over-rack class IDs, taken before the accessory
        /// scan resets them and written back afterwards. ScanForRackOnVortexMixer indexes both
        /// arrays by bay, so they must be filled before it runs.
        /// </summary>
        private int[] VortexMixerDeckIndexes;
        private string[] VortexMixerOverRackIds;

        #region Singleton
        /// <summary>
        /// Backing field for Instance. It is created lazily on first read and cleared by any
        /// assignment to Instance.
        /// </summary>
        private static ScanRacksCommands m_instance = null;
        public static ScanRacksCommands Instance
        {
            // Synchronized, so two threads cannot both create an instance. Every read also records
            // this command as the active one, not just the first read.
            [MethodImpl(MethodImplOptions.Synchronized)]
            get
            {
                if (m_instance == null)
                {
                    m_instance = new ScanRacksCommands();
                }
                AppGlobals.MyActiveCommand = "ScanRacksCommands";

                return m_instance;
            }
            // The assigned value is ignored: any assignment disposes the current instance and
            // clears it, so the next read builds a fresh one.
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
        /// Stops sampler motion with Abort(1) and refreshes the position. It then raises the
        /// aborted flag that both sweep loops test, and logs an audit error. Callers break out of
        /// their loop right after calling it.
        /// </summary>
        public void AbortScan()
        {
            Msg.dialogMessage = "SCAN.ABORTED";
            daltaRaSampler.Instance.Abort(1);
            daltaRaSampler.Instance.GetPosition(false);
            aborted = true;
            _auditTrailService.ReportAction("Scan", "Rack Scan", EnumAuditEventLabel.error.ToString(), new[] { "Rack Scan Aborted!" });
        }

        /// <summary>
        /// Same stop sequence as AbortScan, but it writes no audit entry and also marks the shake
        /// output as incorrect.
        /// </summary>
        public void AbortScanAccessories()
        {
            Msg.dialogMessage = "ACC.SCAN.ABORTED";
            daltaRaSampler.Instance.Abort(1);
            daltaRaSampler.Instance.GetPosition(false);
            aborted = true;
            AppGlobals.shakeOutputIncorrect = true;
        }

        /// <summary>
        /// Entry point for a scan. It returns "" on success, on a stop, on a demo run, outside a
        /// workflow run after accessories were handled, or after a Cancel. Otherwise it returns the
        /// sweep's error text, the InstallVortexMixer command name when mixers are missing,
        /// "rescan", or the "#class:pos|..." accessory string. The scanSpeed argument is passed on
        /// but replaced inside the sweep.
        /// </summary>
        public string StartRackScan(bool fromWorkflowRun, float Ypos = 301, float scanSpeed = 50)
        {
            // The sweep runs from X = 5 to X = 880, covering 16 bays of 55 mm.
            float scanStartX = 5f;
            const float scanEndX = 880f;
            string scanResult = "";
            // Only a standalone scan clears installed bays, accessories, running state and the
            // requires-mixer flag. Inside a workflow run these already describe what the workflow
            // needs and must survive.
            if (!fromWorkflowRun)
            {
                AppGlobals.VortexMixer.ResetBays(); // Used exclusively by StartRackScan, don't reset for other commands.
                AppGlobals.VortexMixer.ResetAccessories(); // Used exclusively by StartRackScan, don't reset for other commands.
                AppGlobals.VortexMixer.ResetRunning();
                AppGlobals.VortexMixer.workflowRequiresVortexMixer = false;
            }
            // Serials and vortex classes are always cleared because GetSerialNumber fills them
            // again while the sweep runs.
            AppGlobals.VortexMixer.ResetSerials();
            AppGlobals.VortexMixer.ResetVortexClasses();

            // Each returned entry has the form "x:classId:serial:deckIndex", with a 0-based
            // deckIndex. scanResult is filled only when the sweep ends with a message for the
            // caller.
            List<string> accessoryXPositions = StartRackScan(Ypos, scanStartX, scanEndX, scanSpeed, ref scanResult, fromWorkflowRun);

            if (AppGlobals.stoppedFromScan)
            {
                return "";
            }
            // A sweep error, "rescan" or "cancelled" is returned before any vortex checks, so
            // those checks only ever see a completed sweep.
            if (scanResult != "")
            {
                return scanResult;
            }

            // When the workflow needs vortex mixers, the number of accessory entries found is
            // compared with the number of mixers configured, and bays are checked before anything
            // else.
            if (AppGlobals.VortexMixer.workflowRequiresVortexMixer)
            {

                // For the time being, we only care about the number of vortex mixers vs. vortex racks. 
                int numberOfVortexMixers = AppGlobals.VortexMixer.Count();
                if (accessoryXPositions.Count != numberOfVortexMixers)
                {
                    // Fewer mixers are configured than accessories were found. The scan still
                    // passes if exactly the configured number of found entries sit on installed
                    // bays. For example, with 2 configured and entries at bays 1, 5 and 9 of which
                    // 1 and 5 are installed, the count is 2 and no install request is returned.
                    if (numberOfVortexMixers < accessoryXPositions.Count)
                    {
                        // less vortex installed than required.
                        int installedVorticesFound = 0;
                        int vortexDeckPosition = 0;
                        for (int i = 0; i != accessoryXPositions.Count; i++)
                        {
                            // The fourth field holds the deck position.
                            try
                            {
                                // Field 3 of the entry is the 0-based deck index that
                                // IsInstalledAtBay expects.
                                vortexDeckPosition = new eVal(accessoryXPositions[i].Split(':')[3].ToString()).ToInt16();
                            }
                            catch (Exception ex)
                            {
                                SysDebug.WriteException($"StartRackScan() Exception A:\n{ex.Message}");
                                vortexDeckPosition = new eVal(accessoryXPositions[i].Split(':')[3].ToString()).ToInt16();
                            }

                            if (AppGlobals.VortexMixer.IsInstalledAtBay(vortexDeckPosition))
                            {
                                installedVorticesFound++;
                            }
                        }
                        if (installedVorticesFound != numberOfVortexMixers)
                        {
                            return EnumGraphicCommandID.InstallVortexMixer.ToString();
                        }
                    }
                    else
                    {
                        // More mixers are configured than accessories were found, so the user is
                        // asked to install them.
                        return EnumGraphicCommandID.InstallVortexMixer.ToString();
                    }
                }
                else
                {
                    // The counts match, so every found accessory must sit on a bay where a mixer
                    // is installed. The first one that does not triggers the install request.
                    int vortexDeckPosition = 0;
                    for (int i = 0; i != accessoryXPositions.Count; i++)
                    {
                        // The fourth field holds the deck position.
                        try
                        {
                            vortexDeckPosition = new eVal(accessoryXPositions[i].Split(':')[3].ToString()).ToInt16();
                        }
                        catch (Exception ex)
                        {
                            SysDebug.WriteException($"StartRackScan() Exception B:\n{ex.Message}");
                            vortexDeckPosition = new eVal(accessoryXPositions[i].Split(':')[3].ToString()).ToInt16();
                        }
                        if (!AppGlobals.VortexMixer.IsInstalledAtBay(vortexDeckPosition))
                        {
                            return EnumGraphicCommandID.InstallVortexMixer.ToString();
                        }
                    }
                }
            }
            else
            {
                // The workflow needs no mixer, so any positive height offset on a positioned
                // workflow rack is set back to 0. Changes are saved only when at least one offset
                // was cleared.
                bool updatedOverRackHeightOffsets = false;
                for (int i = 0; i != DeckData.gWFRacks.Count(); i++)
                {
                    if (DeckData.gWFRacks[i].Position != -1 && DeckData.gWFRacks[i].HeightOffset > 0)
                    {
                        updatedOverRackHeightOffsets = true;
                        DeckData.gWFRacks[i].HeightOffset = 0f;
                    }
                }
                if (updatedOverRackHeightOffsets)
                {
                    SysData.UofW.RackClasses.SaveChanges();
                }
            }


            // Accessory handling runs only when the sweep returned at least one non-empty entry.
            // Otherwise the method returns "", and the sweep has already saved the racks.
            if (accessoryXPositions.Count() > 0 && accessoryXPositions[0].Length > 0)
            {
                UpdatePosition();
                try
                {
                    // In demo mode the accessory scan is skipped. The finally block still clears
                    // the markers and saves the racks before "" is returned.
                    if (!Mode.IsDemo)
                    {
                        Graphic(EnumGraphicCommandID.SetNUmberOfMarkers, new[] { "1" }); // Clear any additional markers from the Graphic gui.

                        // The mixer deck indexes and over-rack IDs are copied before the resets
                        // below wipe them. They are written back after validation and read per bay
                        // inside ScanForRackOnVortexMixer.
                        VortexMixerDeckIndexes = AppGlobals.VortexMixer.GetDeckPositions(); // Back up the deck indexes for vortex mixers.
                        VortexMixerOverRackIds = AppGlobals.VortexMixer.GetRackIds(); // Back up the Over Rack Ids for vortex mixers.

                        AppGlobals.VortexMixer.ResetBays(); // Used exclusively by ScanForFrontDeckAccessoryRacks, don't reset for other commands.
                        AppGlobals.VortexMixer.ResetAccessories(); // Used exclusively by ScanForFrontDeckAccessoryRacks, don't reset for other commands.

                        AppGlobals.VortexMixer.Graphics.Reset(); // Used exclusively by ScanForFrontDeckAccessoryRacks, don't reset for other commands.

                        // Returns ABORT_BUTTON_PRESSED, "rescan", "" (nothing read or Cancel
                        // chosen), or "#class:pos|class:pos" for the racks read on the mixers.
                        var vortexValidationString = ScanForFrontDeckAccessoryRacks(accessoryXPositions, Ypos, scanEndX, scanSpeed, fromWorkflowRun);
                        char separator = '║'; // the symbol used to seperate the record fields as it is unlikely to be used in the error messages.  (default is '|')

                        // A standalone scan stops here with "". From this point on fromWorkflowRun
                        // is always true.
                        if (vortexValidationString.Contains(ABORT_BUTTON_PRESSED) || !fromWorkflowRun)
                        {
                            return "";
                        }
                        if (vortexValidationString.Contains("rescan"))
                        {
                            return "rescan";
                        }
                        // Position validation runs only when the accessory scan recorded at least
                        // one mixer entry.
                        if (AppGlobals.VortexMixer.HasEntries())
                        {
                            var touchWidth = 0;
                            var vortexPosition = "";
                            var validationString = "";
                            // One slot per bay (16 bays). A bay holding a rack class other than
                            // "0000" gets "class║position║name║description║MatSpan", and every
                            // other bay stays empty for ValidatePositions.
                            var installedRackClassIds = new string[16] { "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "" };
                            for (var i = 0; i < 16; i++)
                            {
                                // The rack class is loaded on demand from the database when the
                                // scanned entry does not carry it yet.
                                if (scannedRacks[i].ClassID != "0000")
                                {
                                    if (scannedRacks[i].RackClass == null)
                                    {
                                        scannedRacks[i].RackClass = SysData.UofW.RackClasses.GetSingle(scannedRacks[i].ClassID);
                                    }
                                    installedRackClassIds[i] = scannedRacks[i].ClassID + separator + scannedRacks[i].Position + separator + scannedRacks[i].RackClass.Name + separator + scannedRacks[i].RackClass.Description + separator + scannedRacks[i].RackClass.MatSpan;
                                }
                            }
                            // ValidatePositions is called once per accessory entry with the same
                            // inputs, and the first non-empty result ends the method with a dialog
                            // outcome.
                            for (var i = 0; i != accessoryXPositions.Count; i++)
                            {
                                int rackPositionCausingInvalidVortexLocalisation = -1;
                                // The standalone case has already returned, so this always passes
                                // 1 here.
                                var racksAreAllowedOverTheVortexMixer = fromWorkflowRun ? 1 : 0;
                                validationString = AppGlobals.VortexMixer.ValidatePositions(installedRackClassIds, ref vortexPosition, ref rackPositionCausingInvalidVortexLocalisation, racksAreAllowedOverTheVortexMixer);
                                if (validationString.Length > 0)
                                {
                                    // Add Vortex Mixer Location to Validation Strings
                                    // except for [Vortex can't be installed here] errors as that is already an installation type error.
                                    if (!validationString.Contains("<point>Vortex mixers cannot be installed at deck position ") && vortexPosition.Length > 0)
                                    {
                                        validationString += separator.ToString() + vortexPosition;
                                    }

                                    // The backups are restored before any dialog is shown, so the
                                    // mixer state is intact whichever answer comes back.
                                    AppGlobals.VortexMixer.SetDeckPositions(VortexMixerDeckIndexes); // Restore the backed up deck positions.
                                    AppGlobals.VortexMixer.SetRackIds(VortexMixerOverRackIds); // Restore the backed up over rack ids.
                                    // When a rack position is blamed, the accessory entry at that
                                    // deck index supplies its class (field 1). That class's
                                    // MatSpan becomes the touch width shown in the over-hang
                                    // messages.
                                    if (rackPositionCausingInvalidVortexLocalisation > -1)
                                    {
                                        for (var ax = 0; ax != accessoryXPositions.Count; ax++)
                                        {
                                            if (Convert.ToInt16(accessoryXPositions[ax].Split(':')[3]) == rackPositionCausingInvalidVortexLocalisation)
                                            {
                                                touchWidth = Database.UofW.UofWork.RackClasses.GetSingle(accessoryXPositions[ax].Split(':')[1]).MatSpan;
                                                break;
                                            }
                                        }
                                    }
                                    var result = "";

                                    // Each branch matches a fixed message text, so a change to the
                                    // wording in ValidatePositions breaks the dispatch. For a bay
                                    // installation error, the text after '>' goes to the dialog.
                                    if (validationString.Contains("<point>Vortex mixers cannot be installed at deck position "))
                                    {
                                        result = Sampler.daltaRaSampler.Instance.ShowVortexAccessoryBayInstallationError(fromWorkflowRun, validationString.Split('>')[1]);
                                    }
                                    else if (validationString.Contains(" cannot be installed next to each other. Must be at least 1 deck position between them."))
                                    {
                                        // The part after the separator holds "a:b", the two
                                        // 0-based mixer positions. Each is shown 1-based, so
                                        // "...║3:4" reports mixers at positions 4 and 5.
                                        var vortexMixer1Position = Convert.ToInt16(validationString.Split(separator)[1].Split(':')[0]) + 1;
                                        var vortexMixer2Position = Convert.ToInt16(validationString.Split(separator)[1].Split(':')[1]) + 1;
                                        result = Sampler.daltaRaSampler.Instance.ShowVortexMixerAccessoryInstallationError(vortexMixer1Position, vortexMixer2Position, fromWorkflowRun);
                                    }
                                    else if (validationString.Contains("<point>A deck position must be left between a vortex mixer and a rack. Either move the Rack at deck position "))
                                    {
                                        // The part after the separator is "mixer:rack" with
                                        // 0-based positions. Both are converted to 1-based for the
                                        // dialog.
                                        var det = validationString.Split(separator)[1];
                                        var vortexMixerPosition = Convert.ToInt16(det.Split(':')[0]) + 1;
                                        var rackPosition = Convert.ToInt16(det.Split(':')[1]) + 1;
                                        result = Sampler.daltaRaSampler.Instance.ShowVortexMixerAccessoryInstallationErrorNextToRack(vortexMixerPosition, rackPosition, fromWorkflowRun);
                                    }
                                    else if (validationString.Contains("<point>Racks cannot over-hang from the Vortex Mixer at deck position {0}.".Split('{')[0]))
                                    {
                                        result = Sampler.daltaRaSampler.Instance.ShowAccessoryOverRackLargerThanVortexMixerError(fromWorkflowRun, validationString.Split('>')[1], touchWidth.ToString());
                                    }
                                    else if (validationString.Contains("<point>Racks with more than 4-Pin width are not permitted on Vortex Mixer at deck position {0}".Split('{')[0]))
                                    {
                                        result = Sampler.daltaRaSampler.Instance.ShowAccessoryOverRackLargerThanVortexMixerError(fromWorkflowRun, validationString.Split('>')[1], touchWidth.ToString());
                                    }

                                    // Cancel aborts the scan and returns "". Any other reply
                                    // returns "rescan", and so does a message that matched no
                                    // branch, since result stays empty.
                                    if (result.Contains("Cancel"))
                                    {
                                        AbortScan();
                                        return "";
                                    }
                                    return "rescan";
                                }
                            }
                        }

                        // The "#" prefix means racks were read on the mixers. Each "class:pos"
                        // entry replaces the scanned rack at that 0-based position.
                        if (vortexValidationString.StartsWith("#"))
                        {
                            // Remove prefix - context has been established.
                            var overrackString = vortexValidationString.Replace("#", "");

                            // Split String into seperate substrings based on instance.
                            var overrackEntries = overrackString.Split('|');
                            var rackClassId = "";
                            var position = -1;

                            for (var j = 0; j != overrackEntries.Length; j++)
                            {
                                // Get Rack Class ID from string
                                rackClassId = overrackEntries[j].Split(':')[0];

                                // Get the position
                                position = Convert.ToInt16(overrackEntries[j].Split(':')[1]);

                                // Loop through all possible slots.
                                for (var i = 0; i != scannedRacks.Count(); i++)
                                {
                                    // The match is on the entry's Position field, and only the
                                    // first match is rebuilt because of the break below.
                                    if (scannedRacks[i].Position == position)
                                    {
                                        // The slot gets a new DbRack holding only the class, an ID
                                        // of the form "class-position", the position and the
                                        // installed flag.
                                        scannedRacks[i] = null;
                                        scannedRacks[i] = new DbRack();
                                        scannedRacks[i].ClassID = rackClassId;
                                        scannedRacks[i].RackID = $"{scannedRacks[i].ClassID}-{position}";
                                        scannedRacks[i].Position = position;
                                        scannedRacks[i].IsInstalled = true;

                                        // A rack standing on an installed mixer is raised by the
                                        // OverRackOffset setting, and its slot index is added to
                                        // the mixer graphic.
                                        if (AppGlobals.VortexMixer.IsInstalledAtBay(position))
                                        {
                                            scannedRacks[i].HeightOffset = float.Parse(SysData.UofW.Settings.GetSingle("OverRackOffset").Value);
                                            AppGlobals.VortexMixer.Graphics.AddEntry(i);
                                        }

                                        var rackDefinition = SysData.UofW.RackClasses.GetSingle(rackClassId);
                                        // The new height offset is copied into the workflow rack
                                        // list at the same index. If that copy throws, for example
                                        // because the index is past the list's end, the exception
                                        // is swallowed.
                                        if (DeckData.gWFRacks != null && DeckData.gWFRacks.Count() > 0)
                                        {
                                            try
                                            {
                                                DeckData.gWFRacks[i].HeightOffset = scannedRacks[i].HeightOffset;
                                            }
                                            catch
                                            {
                                                // DB Initialised is responsible for catching this instance.
                                            }
                                        }

                                        scannedRacks[i].IsUsedByWorkflow = false;
                                        rackDefinition.Rack_IsAvailable = true;
                                        // The rack class is marked available and saved for every
                                        // entry, then the graphic gets "class,position,,height"
                                        // with an empty third field.
                                        SysData.UofW.RackClasses.SaveChanges();

                                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.AddRack, $"{rackClassId},{position},,{scannedRacks[i].ObjHeight}");
                                        break;
                                    }
                                }
                            }
                        }
                        // RevertVortexMixerPositions
                        AppGlobals.VortexMixer.SetDeckPositions(VortexMixerDeckIndexes); // Installed Vortex mixer, Deck Positions
                        AppGlobals.VortexMixer.SetRackIds(VortexMixerOverRackIds); // Installed Vortex mixer, Over Rack Ids
                        // When the workflow does not need a mixer, the graphic is still given the
                        // positions of racks standing on mixers so they are drawn.
                        if (!AppGlobals.VortexMixer.workflowRequiresVortexMixer)
                        {
                            Graphic(EnumGraphicCommandID.UpdateOverrackCoords, AppGlobals.VortexMixer.Graphics.GetStringArrayOfVortexMixerPositions()); // render rack over vortex if even it is not required
                        }
                        // The caller receives the same accessory string, which can be "" or the
                        // "#..." list.
                        return vortexValidationString;
                    }
                }
                finally
                {
                    // Turn the markers off.
                    Graphic(EnumGraphicCommandID.SetNUmberOfMarkers, new[] { "0" });

                    // The finally block runs on every exit from the try, including the early ""
                    // and "rescan" returns. So the markers are always switched off, and the racks
                    // are saved once accessories were found.
                    SaveUpdatedRacks();
                }
            }
            return "";
        }

        /// <summary>
        /// Uses exact equality, so it is true only when the whole string is the message prefix. A
        /// string that also carries a position number gives false.
        /// </summary>
        private bool VortexValidationStringConatainsBayInstallationError(string validationString)
        {
            if (validationString == "<point>Vortex mixers cannot be installed at deck position ")
            {
                return true;
            }
            return false;
        }
        
        /// <summary>
        /// Goes through the accessory entries and, for classes 7505 and 7506, reads the rack
        /// sitting on that mixer. It returns ABORT_BUTTON_PRESSED, "rescan", "" after a Cancel or
        /// when nothing was read, or "#class:pos|class:pos" with 0-based positions.
        /// </summary>
        private string ScanForFrontDeckAccessoryRacks(List<string> accessoryXPositions, float Ypos, float endX, float scanSpeed, bool fromWorkflowRun)
        {
            float xPos = 0;
            float zPos = 0f;
            // The current Z setpoint is the reference. Each mixer read goes to this Z minus the
            // mixer height plus a margin.
            float toUpdatedZ = daltaRaSampler.Instance.mm_ZSet; // preserving foot Z pos
            int accessoriesCount = accessoryXPositions.Count();
            var accessoryClassIds = new string[accessoriesCount];
            var result = "";
            var scannedEntries = "";
            // 5 mm of margin above the mixer for a rack that sits slightly above the deck.
            var possibleRackHeightAboveDeck = 5;

            for (int i = 0; i < accessoriesCount; i++)
            {
                // Field 1 of each "x:classId:serial:deckIndex" entry is the class ID.
                accessoryClassIds[i] = accessoryXPositions[i].Split(':')[1];
            }

            Description("Scanning the deck for installed Accessory sub racks.");

            // Get all the x positions to check if RFID rack is installed
            float[] accessoryDeckPosition = new float[accessoriesCount];
            for (int i = 0; i < accessoriesCount; i++)
            {
                try
                {
                    // Each whole entry is converted through eVal. The loop below uses the result
                    // as the X position of that accessory.
                    accessoryDeckPosition[i] = new eVal(accessoryXPositions[i]).ToFloat();
                }
                catch (Exception ex)
                {
                    SysDebug.WriteException("ScanForFrontDeckAccessoryRacks() Exception:\n" + ex.Message);
                    accessoryDeckPosition[i] = new eVal(accessoryXPositions[i]).ToFloat();
                }
            }
            // The loop condition assigns xPos and stops at the first value that is not positive,
            // so later entries are never visited.
            for (int i = 0; i < accessoriesCount && (xPos = accessoryDeckPosition[i]) > 0; i++)
            {
                if ((accessoryClassIds[i] == "7505") || (accessoryClassIds[i] == "7506"))
                {
                    // Example: with OverRackOffset = 40, zPos becomes 45 and the foot goes to
                    // toUpdatedZ - 45.
                    zPos = float.Parse(SysData.UofW.Settings.GetSingle("OverRackOffset").Value); // Get Vertical Height Distance of Vortex Mixer
                    zPos += possibleRackHeightAboveDeck;

                    // Found a Vortex Mixer accessory class
                    result = ScanForRackOnVortexMixer(accessoryClassIds[i], xPos, toUpdatedZ - zPos, fromWorkflowRun);
                    if (result.Contains(ABORT_BUTTON_PRESSED))
                    {
                        return ABORT_BUTTON_PRESSED;
                    }
                    // "#7505:4" becomes "7505:4", and the parts are joined with '|' without a
                    // leading separator.
                    if (result.StartsWith("#"))
                    {
                        var entry = result.Split('#')[1];
                        scannedEntries += scannedEntries.Length > 0 ? "|" + entry : entry;
                    }
                    else if (result.Length > 0)
                    {
                        if (result.Contains("Cancel"))
                        {
                            AbortScan();
                            return "";
                        }

                        return "rescan";
                    }
                }
            }

            // The "#" prefix tells StartRackScan that the string holds rack entries and not an
            // error.
            if (scannedEntries.Length > 0)
            {
                scannedEntries = "#" + scannedEntries;
            }

            return scannedEntries;
        }

        /// <summary>
        /// Refreshes the cached axis positions, waiting for the instrument to be still
        /// (GetPosition(true)).
        /// </summary>
        private void UpdatePosition()
        {
            // Check that the instrument is not moving and update the current position.
            daltaRaSampler.Instance.GetPosition(true);
        }

        /// <summary>
        /// Turns the foot, switches RFID on and moves over the bay's tag at the given Z. It then
        /// makes up to six reads and records the rack found, and during a workflow run it checks
        /// that rack against the mixer. It returns "#class:pos" on success, a dialog reply, or "".
        /// The finally block switches RFID off and re-enables foot rotation, even after an
        /// exception.
        /// </summary>
        private string ScanForRackOnVortexMixer(string classId, float xPos, float zPos, bool fromWorkflowRun)
        {
            try
            {
                // The foot is turned to m_Foot_Aligned_R + 180 before the read move.
                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                    m_Foot_Aligned_R + 180, Speed.R, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                // Automatic foot rotation is disabled so the foot keeps that angle during the
                // reads. SetHardware(12, 1) switches RFID on, and the finally block switches it
                // off again.
                daltaRaSampler.Instance.FootRotateEnable(false);
                Sampler.daltaRaSampler.Instance.SetHardware(12, 1);

                List<DbRackClass> scannedRacksList = new List<DbRackClass>();
                DbRackClass scannedRack = null;
                SamplerResponse samplerResponse = null;
                sr = null;
                // GetRackPositionFromXpos is 1-based, so this is a 0-based bay. Example: xPos 223
                // gives (223 + 11 - 3.48) / 55 ≈ 4.19, so bay 5 (1-based), rackPosition 4, and a
                // read point of 4 * 55 + 3.48 = 223.48.
                int rackPosition = GetRackPositionFromXpos(xPos) - 1;

                xPos = rackPosition * BAY_WIDTH + DEFAULT_RFID_X_OFFSET; // Will look at base position + RFID offset of the bay

                // Stale responses are drained so the first read belongs to this bay.
                ClearRFIDBuffer();
                MoveCommands.Instance.MultiMove(xPos, Speed.X, -1000f, -1000f, zPos, Speed.Z, -1000f, -1000f, -1, -1000f, -1000f, -1,
                    -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                var rfidStatus = "";
                // The post-decrement test lets the body run six times, with the counter at 5, 4,
                // 3, 2, 1 and 0. The "?" handling below fires only on the sixth pass.
                int numberOfAttemptsToReadRfid = 5;

                do
                {
                    // Verification One - Check for numbers [Populated will give numbers]
                    samplerResponse = Sampler.RFID.Instance.GetRFIDResponseWithClassID(false);

                    // Messages longer than 8 characters are only logged as bad and are not
                    // decoded.
                    if (samplerResponse != null && samplerResponse.Message.Length > 0)
                    {
                        if (CommonSettings.Write_To_Console)
                        {
                            var isBadResponse = samplerResponse.Message.Length > 8;
                            Console.WriteLine("srRack.msg            : {0} {1}", samplerResponse.Message, isBadResponse ? " <-BAD" : " <-GOOD");
                        }

                        // Only an 8-character message is decoded. Any other length goes straight
                        // to the next attempt.
                        if (samplerResponse.Message.Length == 8)
                        {
                            // Verification Two - Check the length is 8 chars (other lengths are mangled)

                            // Determine the Rack Class ID from the RFID Response
                            rfidStatus = GetRackClassIdFromSamplerResponse(ref samplerResponse);

                            // A tag that still cannot be decoded on the last pass, during a
                            // workflow run, ends the method. The foot rises 100 mm at 70% Z speed,
                            // and the user is shown which rack class was expected on this bay.
                            if  (
                                (rfidStatus == "?") 
                                && (numberOfAttemptsToReadRfid == 0)
                                )
                            {
                                if (fromWorkflowRun)
                                {

                                    string rackClassId = VortexMixerOverRackIds[rackPosition];
                                    string rackClassToLoad = "";
                                    if (rackClassId != "")
                                    {
                                        // The expected rack's name has its commas replaced by the
                                        // null character and is followed by "|" and the 0-based
                                        // bay.
                                        rackClassToLoad = SysData.UofW.RackClasses.GetSingle(rackClassId).Name.Replace(',','\0') + "|" + rackPosition;
                                    }
                                    else
                                    {
                                        SysDebug.WriteDebugWarning("WARNING: RackClassID was missing from VortexMixerOverRackIds[] array. Backup message shown to user as a result.");
                                    }
                                    MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, zPos - 100, Speed.Z * 0.7f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                        -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                                    return Sampler.daltaRaSampler.Instance.ShowMissingRackOnVortexMixerError(rackClassToLoad);
                                }
                            }
                            

                            // The status here is either "?" or four characters taken from the
                            // 8-character message. So in practice a reading is rejected only when
                            // its class is not in the database, and the loop then tries again.
                            if (rfidStatus != "?")
                            {
                                // Accept the reading unless it is a well formed class id that is unknown to the database.
                                if (rfidStatus == string.Empty || rackPosition <= -1 || rfidStatus.Length != 4 || SysData.UofW.RackClasses.GetSingle(rfidStatus) != null)
                                {
                                    // The mixer entry, the rack class and the shared
                                    // thisRFID/scannedRacks record are updated, and the loop stops
                                    // after the first accepted reading.
                                    AppGlobals.VortexMixer.AddEntry(rackPosition, rfidStatus);
                                    scannedRack = SysData.UofW.RackClasses.GetSingle(rfidStatus);
                                    scannedRacksList.Add(scannedRack);
                                    SetAccSubRackRFID(samplerResponse, rackPosition, fromWorkflowRun);
                                    break;
                                }
                            }
                        }
                    }
                }
                while (numberOfAttemptsToReadRfid-- > 0);


                // In a workflow run with a response, the rack read must be one of the racks
                // compatible with the mixer's MatSpan.
                bool traversedCompatibleRack = false;
                if (fromWorkflowRun && samplerResponse != null)
                {
                    // The mixer class is taken from the bay record, or from the accessory's own
                    // class ID when the bay has none.
                    DbRackClass vortexClassOverRack = Database.UofW.UofWork.RackClasses.GetSingle(AppGlobals.VortexMixer.GetVortexClassByBay(rackPosition));

                    // The vortex class may not be on top of the vortex when there's a rack worthy error.
                    if (vortexClassOverRack == null)
                    {
                        vortexClassOverRack = Database.UofW.UofWork.RackClasses.GetSingle(classId); // Fall back to the vortex class ID.
                    }

                    if (vortexClassOverRack != null)
                    {
                        foreach (var vortexTouchingBayRack in Sampler.daltaRaSampler.Instance.CompatibleRacks(vortexClassOverRack.MatSpan))
                        {
                            foreach (var scannedRackOverVortex in scannedRacksList)
                            {
                                if (vortexTouchingBayRack.ClassID == scannedRackOverVortex.ClassID)
                                {
                                    traversedCompatibleRack = true;
                                }
                            }
                        }
                    }
                }

                // Message out if the bay class found isn't the right one.
                if (scannedRack == null)
                {
                    if (fromWorkflowRun && samplerResponse != null && VortexMixerDeckIndexes[rackPosition] > 0)
                    {
                        string rackClassId = VortexMixerOverRackIds[rackPosition];
                        string rackClassToLoad = "";
                        rackClassToLoad = SysData.UofW.RackClasses.GetSingle(rackClassId).Name.Replace(',', '\0') + "|" + rackPosition;

                        MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, zPos - 100, Speed.Z * 0.7f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                        return Sampler.daltaRaSampler.Instance.ShowMissingRackOnVortexMixerError(rackClassToLoad);
                    }
                }

                // A rack was read but is not compatible with the mixer. During a workflow run the
                // foot rises and the rack's description is shown. Outside a workflow run this case
                // falls through.
                if (!traversedCompatibleRack && scannedRacksList.Count() > 0)
                {
                    if (fromWorkflowRun)
                    {
                        MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, zPos - 100, Speed.Z * 0.7f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                        return Sampler.daltaRaSampler.Instance.ShowIncompatibleSubRackOnVortexMixerError_RunMode(scannedRack.Description);
                    }
                }

                // The same missing-rack dialog as above when nothing was read. The list is empty
                // in exactly the cases where scannedRack is null, so this is reached only when the
                // earlier condition was false.
                if (scannedRacksList.Count() == 0)
                {
                    if (fromWorkflowRun && samplerResponse != null && VortexMixerDeckIndexes[rackPosition] > 0)
                    {
                        // Rare Condition:
                        // This means samples already loaded into the vortex mixers still required for progression.
                        string rackClassId = VortexMixerOverRackIds[rackPosition];
                        string rackClassToLoad = "";                 
                        rackClassToLoad = SysData.UofW.RackClasses.GetSingle(rackClassId).Name.Replace(',', '\0') + "|" + rackPosition;

                        MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, zPos - 100, Speed.Z * 0.7f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                        return Sampler.daltaRaSampler.Instance.ShowMissingRackOnVortexMixerError(rackClassToLoad);
                    }
                }


                // The same acceptance rule as in the read loop, but with a known class required.
                // Example result: "#7505:4".
                if (rfidStatus != string.Empty && rackPosition > -1  && rfidStatus.Length == 4 && SysData.UofW.RackClasses.GetSingle(rfidStatus) != null)
                {
                    // Success case: Rack class found in the DB and the accessory rack class is in the bay we expect.
                    return string.Format("#{0}:{1}", rfidStatus, rackPosition);
                }

                return "";

            } 
            finally
            {
                Sampler.daltaRaSampler.Instance.SetHardware(12, 0); // disable RFID while Foot is rotating.
                daltaRaSampler.Instance.FootRotateEnable(true); // Restore back orientation to align foot parallel to main diagonal
            }
        }

        /// <summary>
        /// Returns "?" when neither half of the message is "0000", and otherwise the other half.
        /// "00007505" and "75050000" both give "7505". The caller has already made sure the message
        /// has 8 characters.
        /// </summary>
        private string GetRackClassIdFromSamplerResponse(ref SamplerResponse sr)
        {
            if (!sr.Message.StartsWith("0000") && !sr.Message.EndsWith("0000"))
            {
                return "?";
            }
            if (sr.Message.StartsWith("0000"))
            {
                return sr.Message.Substring(4, 4);
            }
            if (sr.Message.EndsWith("0000"))
            {
                return sr.Message.Substring(0, 4);
            }

            return "";
        }

        #region helper methods

        /// <summary>
        /// Drains the RFID buffer and discards the status code that the ref overload returns.
        /// </summary>
        private void ClearRFIDBuffer()
        {
            SamplerResponse sr = new SamplerResponse("");
            ClearRFIDBuffer(ref sr);
        }
        /// <summary>
        /// Appends the ClassID of every rack class flagged IsAccessory to the caller's list.
        /// </summary>
        private void GetAccessoryIds(ref List<string> accessories)
        {
            List<DbRackClass> allRackClasses = SysData.UofW.RackClasses.GetAll().ToList();
            for (int i = 0; i < allRackClasses.Count(); i++)
            {
                if (allRackClasses[i].IsAccessory)
                {
                    accessories.Add(allRackClasses[i].ClassID);
                }
            }
        }

        // Determine if accessory is installed on the deck or not
        private bool FrontDeckAccessory(List<string> accList, string classId, int indexOnDeck)
        {
            // A class counts as a front-deck accessory only at positions up to 16. The caller
            // passes 1-based positions, so position 16 is the last bay.
            for (int i = 0; i < accList.Count; i++)
            {
                // The bay test does not depend on the list index, so this amounts to "class is
                // listed and position ≤ 16".
                if (accList[i] == classId && indexOnDeck <= 16)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Sweeps the foot from scanStartX to scanEndX reading rack tags, and fills scannedRacks
        /// through SetRackRFID/UpdateRacks. It returns the accessory entries and sets scanResult to
        /// an error text, "rescan" or "cancelled" when the sweep ends early. With firmware polling,
        /// the firmware stops the drive at each tag. Otherwise the code steps bay by bay and falls
        /// back to a continuous drive between tags.
        /// </summary>
        public List<string> StartRackScan(float Ypos, float scanStartX, float scanEndX, float speed, ref string scanResult, bool fromWorkflowRun)
        {        
            List<string> accessoryPositions = new List<string>();

            // The RFID layer counts consecutive empty responses. Zeroing the count here lets the
            // 50-response limit apply to this scan only.
            Sampler.RFID.Instance.emptyResponses = 0;

            const int numberOfEmptyResponsesBeforeFailureMsg = 50;
            const int retriesToGetRackToWork = 2;

            // Pulse polling with a smooth-move multiplier of 10 is used only when the firmware is
            // new enough and the stored multiplier is below 10. The stored value is restored in
            // the finally block.
            bool useRackRFIDPulsePolling = true;
            int hardwareSmoothMoveMultiplierForRFIDPulses = 1; // Default multiplier - please ensure firmware supports this command whenever making changes to this logic.

            int main__ = -1;
            int p__ = -1;
            // EEPROM address 444 holds the multiplier in effect before the scan, and SetSmoothMove
            // writes it back at the end.
            int initialMoveMultiplierValue = daltaRaSampler.Instance.ReadEEPROM_asInt(444);

            AppGlobals.GetMainFirmwareVersionsAsIntegers(daltaRaSampler.Instance.GetVersionNumber(1), ref main__, ref p__);
            // Firmware 1.57 or later, or any main version above 1, qualifies. A stored multiplier
            // of 10 or more is kept as it is and pulse polling is switched off. Older firmware
            // gets 0 as the value to restore.
            if (((main__ == 1) && (p__ >= 57)) || (main__ > 1))
            {
                if (initialMoveMultiplierValue < 10)
                {
                    hardwareSmoothMoveMultiplierForRFIDPulses = 10;
                }
                else
                {
                    useRackRFIDPulsePolling = false;
                }
            }
            else
            {
                initialMoveMultiplierValue = 0; // Not Applicable.
            }

            scanStart_X = scanStartX;
            scanEnd_X = scanEndX;
            scanSpeed = speed;
            // The speed argument is overwritten. The result is 70 only during a workflow run with
            // mixer entries absent and debug lines buffered, and 50 in every other case.
            scanSpeed = AppGlobals.VortexMixer.HasEntries() ? 50 : 70;
            if (!fromWorkflowRun)
            {
                scanSpeed = 50;
            }

            if (SysDebug.GetBufferedLinesCount() == 0)
            {
                scanSpeed = 50;
            }

            // Queries both firmware versions, which takes up to four tries each. The result
            // decides between the firmware polling loop and the stepping loop.
            bool firmwarePollingAvailable = FirmwarePollingAvailable();

            Graphic(EnumGraphicCommandID.SetNUmberOfMarkers, new[] { "0" }); // Turn off all markers
            daltaRaSampler.Instance.FootRotateEnable(true); // align foot along the main diagonal, rotate foot around R axis if necessary
            Description("Scan the deck for installed racks.");

            // A process that is not running gets an empty list before anything moves. This return
            // comes before the try, so the finally restoration does not run.
            if (ProcessMode != EnumProcessMode.Running)
            {
                return accessoryPositions;
            }

            // Connect this app to the sampler
            daltaRaSampler.Instance.Connect(false, false, false);

            // Initialize sampler if and only if sampler is not initialized.
            if (!daltaRaSampler.Instance.IsInitialized)
            {
                // Full initialization runs only when the sampler reports it is not initialized
                // yet.
                daltaRaSampler.Instance.Initialize(daltaRaSampler.AxisInit.All, true, false);
            }

            List<string> frontDeckAccessoryList = new List<string>();
            GetAccessoryIds(ref frontDeckAccessoryList);

            // Synchronised moves are switched off for the scan, and the saved value is put back in
            // the finally block.
            bool workflowRunEnabled = Speed.Use_Synchronised_Moves;
            Speed.Use_Synchronised_Moves = false;

            // Times the scan, and the finally block compares the time against the estimated rack
            // scan time.
            WF_RUN_TIME.eStopWatch sw = new WF_RUN_TIME.eStopWatch("StartRackScan()", true);
            sw.Start();


            try
            {

                GraphicStatus("Scanning the Racks...");
                _auditTrailService.AddAuditEvent("Racks", EnumAuditEventLabel.ok.ToString());
                // The running state is checked again inside the try, so leaving here still
                // restores the hardware settings in the finally block.
                if (ProcessMode != EnumProcessMode.Running)
                {
                    return accessoryPositions;
                }

                // scannedRacks is replaced with fresh slots that already hold the accessories
                // stored in the database.
                scannedRacks = ResetRacks(); // zero out the racks.

                float scanHeight = 165f;
                float RFIDDistFromFoot = 21f;
                // The RFID datum Z is the deck base minus the 165 mm scan height and the 21 mm
                // between the reader and the foot.
                float RFID_Datum_Pos_Z = DeckInfo.BasePos - scanHeight - RFIDDistFromFoot;

                daltaRaSampler.Instance.GetPosition(true);
                // Calibration is suspended during the scan because the Y and Z targets below come
                // from Cal_XYZ explicitly. It is turned back on in the finally block.
                Sampler.Calibration.Instance.ApplyCalibration = false;

                FootPositions footPos = new FootPositions();

                // Uses the rack-scan foot positions. This move brings Z to the datum, F to 21 and
                // G to 21 minus the foot's gOffset.
                footPos = LH_Syringe.Instance.GetFootPositions(EnumFootPosition.RackScan, -1f, null);
                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, RFID_Datum_Pos_Z, Speed.Z, RFIDDistFromFoot, Speed.F, -1,
                    RFIDDistFromFoot - footPos.gOffset, Speed.G, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                /*---Step1.Move back the foot to the rack scan height as it will add offset to current Z position in case of last move was 
                 for ink foot purge and foot is waisted DOWN.
                Default position is with parallel to diagonal So a single movement will take care of:
                the waisted offset (if necessary), the travel of Z axis from base to rack scan height. ---*/

                bool useCalibrationForRackScan = true;
                float rfidStartScanPosY = 100;
                float rackRFIDYOffset = -1f;
                // With rackRFIDYOffset = -1 this is BasePos - 99.
                float rfidYPos = DeckInfo.BasePos - rfidStartScanPosY - rackRFIDYOffset;
                float firstRackRFIDPos = rfidYPos;
                float lastRackRFIDPos = Ypos;
                float firstRFIDPosY = rfidYPos;
                float lastRFIDPosY = Ypos;

                float starting_rFIDXtravelShift = 0f;
                float starting_rFIDYtravelShift = 0f;
                

                // Cached travel adjustment
                float velocity_exp_y = Speed.Y;
                float velocity_exp_y_2 = velocity_exp_y;
                float velocity_exp_z = Speed.Z;
                float velocity_exp_z_2 = velocity_exp_z;
                float horzTravelSpeed = Speed.X;
                float workflow_FailsafePadding = 0.2f;
                // Cal_XYZ at the start X gives the calibrated values the moves use: element 1 as
                // the Y target and element 2 as the Z target.
                if (useCalibrationForRackScan)
                {
                    List<float> calPosRfidPos = Sampler.Calibration.Instance.Cal_XYZ(scanStart_X, Ypos, rfidYPos, rfidStartScanPosY, 1, true, true);
                    lastRackRFIDPos = calPosRfidPos[1];
                    firstRackRFIDPos = calPosRfidPos[2];
                }


                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine("############## START SCAN ################");
                }

                // The RackScanOffsetFromStandardZPos setting is taken off the Z target at both the
                // start and the end of the sweep.
                float rackScanExtraHeightChange = SysData.UofW.Settings.GetSingle("RackScanOffsetFromStandardZPos").SingleValue;
                firstRackRFIDPos = firstRackRFIDPos - rackScanExtraHeightChange; 

                /* Move the foot over the starting scan position in front of the machine, i.e. around Y=Ypos */
                MoveCommands.Instance.MultiMove(scanStart_X, Speed.X, lastRackRFIDPos, Speed.Y, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                    m_Foot_Aligned_R + 180, Speed.R, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                // Z is lowered at 85% of the configured Z speed together with the F and G moves to
                // the scan height. The foot is turned to 180 at the same time.
                var sgTrackGoesAtTheEndOfSweep = SysData.UofW.Settings.GetSingle("Speed_Move_Z").SingleValue * 0.85f;
                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, firstRackRFIDPos, sgTrackGoesAtTheEndOfSweep,
                    rfidStartScanPosY, SysData.UofW.Settings.GetSingle("Speed_Move_F").SingleValue, -1,
                    rfidStartScanPosY - footPos.gOffset, SysData.UofW.Settings.GetSingle("Speed_Move_G").SingleValue, -1,
                    180f, Speed.R, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                // move to find the starting position of the bay over the RFID pads

                var lastStatus = EnumStateMachine.BUSY;

                // Foot rotation stays off and RFID stays on until the scan ends, when both are
                // switched back.
                daltaRaSampler.Instance.FootRotateEnable(false);
                daltaRaSampler.Instance.SetHardware(12, 1); // enable RFID, restored at the end of the scan
                
                // The two reads after unblocking the buffer throw away stale tag data left from
                // before the scan.
                RFID.Instance.BlockRFIDBuffer(false); // Disable blocking when using for loop method.
                RFID.Instance.GetRFIDResponse();
                RFID.Instance.GetRFIDResponse();

                lastStatus = EnumStateMachine.BUSY;

                // Debug log of the frequency measures at the start of the rack scan
                RFID.Instance.GetCoilFrequency("Start Rack Scan");

                // Calibrating at the end X gives the Y and Z at the far end. The differences
                // become slopes per mm of X, so Y and Z can follow X during the drive.
                if (useCalibrationForRackScan)
                {
                    var calPosRfidPos = Sampler.Calibration.Instance.Cal_XYZ(scanEnd_X, Ypos, rfidYPos, rfidStartScanPosY, 1, true, true);
                    lastRFIDPosY = calPosRfidPos[1];
                    firstRFIDPosY = calPosRfidPos[2];

                    float x_axisTravelMax = scanEnd_X - scanStart_X;
                    float y_axisTravelMax = lastRFIDPosY - lastRackRFIDPos;
                    float z_axisTravelMax = firstRFIDPosY - firstRackRFIDPos;

                    // Example: start Y 300, end Y 302 over 875 mm of X gives a slope of about
                    // 0.00229, and the Y speed becomes scanSpeed × 0.00229 so both axes finish
                    // together. A change of 0.2 mm or less is treated as flat, and the end Y is
                    // set equal to the start Y.
                    if (Math.Abs(y_axisTravelMax) > workflow_FailsafePadding)
                    {
                        starting_rFIDYtravelShift = (y_axisTravelMax / x_axisTravelMax); // ratio
                        velocity_exp_y = scanSpeed * Math.Abs(starting_rFIDYtravelShift);
                        velocity_exp_y_2 = horzTravelSpeed * Math.Abs(starting_rFIDYtravelShift);
                    }
                    else
                    {
                        lastRFIDPosY = lastRackRFIDPos;
                    }
                    // The Z slope is handled the same way. Under 0.2 mm of change, the end Z
                    // target equals the start Z target and no Z slope is applied.
                    if (Math.Abs(z_axisTravelMax) > workflow_FailsafePadding)
                    {
                        starting_rFIDXtravelShift = (z_axisTravelMax / x_axisTravelMax); // max z (height difference by end of scan)
                        velocity_exp_z = scanSpeed * Math.Abs(starting_rFIDXtravelShift);
                        velocity_exp_z_2 = horzTravelSpeed * Math.Abs(starting_rFIDXtravelShift);
                    }
                    else
                    {
                        firstRFIDPosY = firstRackRFIDPos;
                    }
                }

                firstRFIDPosY = firstRFIDPosY - rackScanExtraHeightChange;
                
                // The flag is cleared just before the loops. An abort raised earlier, during
                // setup, does not end this sweep.
                aborted = false;
                
                float thisXpos = 0;
                int thisRackclassIndex = 0;

                float toXnext = 0;

                bool inProgress = false;

                Graphic(EnumGraphicCommandID.SetNUmberOfMarkers, new[] { "1" });

                // With firmware polling the drive to the end X is started only when no rack is
                // read at the start position. If a rack is already under the foot, the loop below
                // finds the sampler idle and handles it first.
                if (firmwarePollingAvailable)
                {
                    if (useRackRFIDPulsePolling)
                    {
                        SetSmoothMove(hardwareSmoothMoveMultiplierForRFIDPulses);
                    }
                    sr = Sampler.RFID.Instance.GetRFIDResponseWithClassID(false);
                    if (GetRackClassFromRFIDResponse() == "")
                    {
                        SetFirmwareRFIDPolling(1);
                        MoveCommands.Instance.MultiMove(scanEnd_X, scanSpeed, lastRFIDPosY, velocity_exp_y, firstRFIDPosY, velocity_exp_z, -1000f, -1000f, -1, -1000f, -1000f, -1,
                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "None", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR); // Kick off the drive and scan
                    }
                }


                // Outer loop. The polling branch always leaves through the break after its inner
                // loop, so the stepping code further down runs only without firmware polling.
                do
                {
                    bool isFirmwarePollingMode = false;
                    thisRackclassIndex = 0;
                    thisXpos = 0;
                    inProgress = false;

                    // Polls every 100 ms until X reaches scanEnd_X - 15 (865 with the default end)
                    // or the scan is aborted. IDLE is treated as the drive having stopped over a
                    // tag.
                    if (firmwarePollingAvailable)
                    {
                        do
                        {
                            System.Threading.Thread.Sleep(100);
                            EnumStateMachine status = daltaRaSampler.Instance.GetStatus();
                            
                            if (status == EnumStateMachine.IDLE)
                            {
                                // The read offset depends on the class first read: 0050 gives
                                // 26.48, 7505 gives -4.02, 7506 gives -7.52, and any other class
                                // keeps 3.48.
                                float offsetForRackRFID = DEFAULT_RFID_X_OFFSET;
                                sr = Sampler.RFID.Instance.GetRFIDResponseWithClassID(false);
                                var rackClassID = GetRackClassFromRFIDResponse();
                                if (rackClassID == "0050")
                                {
                                    offsetForRackRFID  += 23f;
                                }
                                else if (rackClassID == "7505")
                                {
                                    offsetForRackRFID += -7.5f;
                                }
                                else if (rackClassID == "7506")
                                {
                                    offsetForRackRFID += -11f;
                                }
                                SysDebug.WriteDebug(string.Format("Rack Class detected on first RFID read: {0}, RFID X Offset: {1}", rackClassID, offsetForRackRFID));

                                daltaRaSampler.Instance.GetPosition(false);
                                thisXpos = daltaRaSampler.Instance.mm_X;
                                int nextXpos = 1;
                                // The two nearest bays for the stop position. Example: X 170 with
                                // offset 3.48 gives bays 3 and 4 (0-based).
                                var bayPositions = GetClosestRackIndexesFromXpos(thisXpos, offsetForRackRFID);
                                int firstCheckBay = bayPositions.Item1;
                                int secondCheckBay = bayPositions.Item2;

                                // Each of the two passes tries the nearest bay and then, when it
                                // differs, the second one, moving slowly to each. nextXpos becomes
                                // the 1-based bay that gave a class.
                                for (var retries = 1; retries <= retriesToGetRackToWork; retries++)
                                {
                                    rackClassID = MoveToExpectedRFIDPositionAndGetRackClass(firstCheckBay, offsetForRackRFID);
                                    if (!string.IsNullOrEmpty(rackClassID))
                                    {
                                        // This will be the first index.
                                        nextXpos = firstCheckBay + 1;
                                        break;
                                    } 
                                    if (firstCheckBay != secondCheckBay)
                                    {
                                        rackClassID = MoveToExpectedRFIDPositionAndGetRackClass(secondCheckBay, offsetForRackRFID);
                                        if (!string.IsNullOrEmpty(rackClassID))
                                        {
                                            // This will be the second index.
                                            nextXpos = secondCheckBay + 1;
                                            break;
                                        }
                                        SysDebug.WriteDebug($"Retrying both closest bay positions for expected RFID read positon. Attempt: {retries}");
                                    }
                                }
                                // No class at either bay: the foot moves to the farther candidate,
                                // polling is switched on again and the drive to the end resumes
                                // from there.
                                if (string.IsNullOrEmpty(rackClassID))
                                {
                                    SysDebug.WriteDebug("Continue with Rack Scan as there was no Rack detected.");
                                    int farthestBayWithNoRack =  firstCheckBay > secondCheckBay ? firstCheckBay : secondCheckBay;
                                    MoveToExpectedRFIDReadPosition(farthestBayWithNoRack, offsetForRackRFID);
                                    SetFirmwareRFIDPolling(1);
                                    MoveCommands.Instance.MultiMove(scanEnd_X, scanSpeed, lastRFIDPosY, velocity_exp_y, firstRFIDPosY, velocity_exp_z, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                        -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "None", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR); // Kick off the drive and scan
                                }
                                else
                                {
                                    // More than 50 consecutive empty responses abort the scan and
                                    // show a restart message. The break ends the polling loop.
                                    if (Sampler.RFID.Instance.emptyResponses > numberOfEmptyResponsesBeforeFailureMsg)
                                    {
                                        string msg = $"RackScan - {Sampler.RFID.Instance.emptyResponses} empty responses has been received continuously.";
                                        if (CommonSettings.Write_To_Console)
                                        {
                                            Console.WriteLine(msg);
                                        }
                                        SysDebug.WriteDebug(msg);
                                        AbortScan();
                                        msg = "Unexpected problem when scanning the racks.\nPlease restart the daltaRa and try to scan the racks again.,OK, RFID module is not responsive.";
                                        wfGraphicRouter.FireCommand(EnumGraphicCommandID.C_UserResponse1Btn, msg);
                                        break;
                                    }
                                    // During a workflow run a class above 7000 needs its serial.
                                    // If two matching reads cannot be had, the foot is parked (Z
                                    // 21, F 20, G 0, R 0, then X 400 / Y 160), the message is
                                    // stored in scanResult and the scan is aborted.
                                    if (fromWorkflowRun && int.Parse(rackClassID) > 7000
                                        && GetSerialNumber(rackClassID, nextXpos, false) == serial_num_status.NOT_RETRIEVED)
                                    {
                                        // Failsafe: return the foot back to a safe park position.
                                        MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, 21f, Speed.Z, 20f, Speed.F, -1, 0f, Speed.G, -1,
                                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                                        MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                            0f, Speed.R, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR); // back to parallel to the diag.

                                        MoveCommands.Instance.MultiMove(400f, Speed.X, 160f, Speed.Y, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                                        scanResult = $"{"Cannot retrieve Serial Number from Vortex Mixer"} at position {nextXpos}" + "\n" + "Try running workflow again" + "\n" + "If problem persists please contact daltaRa Technical Support";
                                        AbortScan();
                                        break;
                                    }
                                    
                                    if (thisXpos > -10)
                                    {
                                        string classId = GetRackClassFromRFIDResponse();

                                        string serial = "-";

                                        // Update front deck
                                        if (FrontDeckAccessory(frontDeckAccessoryList, classId, nextXpos))
                                        {
                                            accessoryPositions.Add(thisXpos.ToString() + ":" + classId + ":" + serial + ":" + (nextXpos - 1).ToString());
                                            /* Added deck index to be used for checking for vortex pass thru */
                                            daltaRaSampler.Instance.SoundBuzzer(50);
                                        }

                                        // Classes 7505 and 7506 are passed as the standard scan
                                        // type, which stops UpdateRacks from sounding the buzzer
                                        // for them.
                                        bool isRackIdStandardScanType = classId == "7505" || classId == "7506";
                                        // A class missing from the database stores the message,
                                        // parks the foot and returns the list at once. The finally
                                        // block still runs, but the save at the end of the sweep
                                        // is skipped.
                                        if (SetRackRFID(fromWorkflowRun, nextXpos, isRackIdStandardScanType) == RFID_Status.NOT_IN_DATABASE)
                                        {
                                            rackClassDoesNotExistMsg = MakeRackNotExistMessage(classId, nextXpos);

                                            MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, 21f, Speed.Z, 20f, Speed.F, -1, 0f, Speed.G, -1,
                                                -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                                            MoveCommands.Instance.MultiMove(400f, Speed.X, 160f, Speed.Y, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                                -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                                            return accessoryPositions;
                                        }
                                        
                                        // thisRFID.Index is 1-based, so Index + MatSpan - 1 is the
                                        // 0-based bay just past the rack. Example: Index 3 with
                                        // MatSpan 2 gives 4, and the next read point is 4 * 55 +
                                        // 3.48 = 223.48.
                                        thisRackclassIndex = thisRFID.Index + SysData.UofW.RackClasses.GetSingle(classId).MatSpan - 1;
                                        
                                        // Index 16 or more is past the last bay, so the polling
                                        // loop ends.
                                        if (thisRackclassIndex >= 16)
                                        {
                                            break;
                                        }
                                        
                                        toXnext = thisRackclassIndex * BAY_WIDTH + DEFAULT_RFID_X_OFFSET;
                                        
                                        // Y and Z follow the calibrated slopes, measured from
                                        // scanStart_X, so the reader keeps the same height over
                                        // every bay.
                                        MoveCommands.Instance.MultiMove(toXnext, horzTravelSpeed,
                                            lastRackRFIDPos + starting_rFIDYtravelShift * (toXnext - scanStart_X), velocity_exp_y_2,
                                            firstRackRFIDPos + starting_rFIDXtravelShift * (toXnext - scanStart_X), velocity_exp_z_2,
                                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                                        clearRFIDBuffer();
                                    }

                                    // A read at the new spot decides the next step. No rack means
                                    // polling is switched on again and the drive resumes. A rack
                                    // means the next IDLE poll handles it.
                                    sr = Sampler.RFID.Instance.GetRFIDResponseWithClassID(false);
                                    rackClassID = GetRackClassFromRFIDResponse();
                                    if (rackClassID == "")
                                    {
                                        SetFirmwareRFIDPolling(1);
                                        MoveCommands.Instance.MultiMove(scanEnd_X, scanSpeed, lastRFIDPosY, velocity_exp_y, firstRFIDPosY, velocity_exp_z, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                            -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "None", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR); // Kick off the drive and scan
                                    }
                                }
                            }
                            else
                            {
                                // A bumper fault during the drive is thrown and handled by the
                                // catch below.
                                if (status == EnumStateMachine.FAULT)
                                {
                                    EnumFailureFault fault = daltaRaSampler.Instance.GetFault(false);
                                    if (fault == EnumFailureFault.BUMPER)
                                    {
                                        throw new Exception("[BUMPER:] Foot bumped during Rack Scan.");
                                    }
                                }

                                daltaRaSampler.Instance.GetPosition(false);
                                thisXpos = daltaRaSampler.Instance.mm_X;
                            }
                            if (aborted)
                            {
                                break;
                            }
                        } while (daltaRaSampler.Instance.mm_X < (scanEnd_X - 15));

                        break;

                    }

                    // Stepping loop. isFirmwarePollingMode here means a continuous drive is under
                    // way that the code started itself, and it is cleared when a tag is found.
                    do
                    {
                        if (isFirmwarePollingMode)
                        {
                            sr = Sampler.RFID.Instance.GetRFID_ClassID(50);
                        }
                        else
                        {
                            // Index 16 or more is past the last bay.
                            if (thisRackclassIndex > 15)
                            {
                                break;
                            }
                            // Index 0 means the first pass, which reads at the current position
                            // without moving.
                            if (thisRackclassIndex > 0)
                            {
                                toXnext = thisRackclassIndex * BAY_WIDTH + DEFAULT_RFID_X_OFFSET; // Move to the next bay.
                                MoveCommands.Instance.MultiMove(toXnext, horzTravelSpeed,
                                    lastRackRFIDPos + starting_rFIDYtravelShift * (toXnext - scanStart_X), velocity_exp_y_2,
                                    firstRackRFIDPos + starting_rFIDXtravelShift * (toXnext - scanStart_X), velocity_exp_z_2,
                                    -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
                                
                                clearRFIDBuffer();
                            }

                            sr = Sampler.RFID.Instance.GetRFID_ClassID(50); // Read the RFID at the current bay
                        }

                        // More than 50 consecutive empty responses abort the scan, and the break
                        // ends the stepping loop.
                        if (Sampler.RFID.Instance.emptyResponses > numberOfEmptyResponsesBeforeFailureMsg)
                        {
                            string msg = $"RackScan - {Sampler.RFID.Instance.emptyResponses} empty responses has been received continuously.";
                            if (CommonSettings.Write_To_Console)
                            {
                                Console.WriteLine(msg);
                            }
                            SysDebug.WriteDebug(msg);
                            AbortScan();
                            msg = "Unexpected problem when scanning the racks.\nPlease restart the daltaRa and try to scan the racks again.,OK, RFID module is not responsive.";
                            wfGraphicRouter.FireCommand(EnumGraphicCommandID.C_UserResponse1Btn, msg);
                            break;
                        }

                        string rackClassID = GetRackClassFromRFIDResponse();
                        // A non-empty message that does not decode is logged as an unknown packet
                        // and treated as "no rack".
                        if (rackClassID.Length == 0 && sr != null && sr.Message != string.Empty)
                        {
                            var unknownReturnPacket = $"RackScan - Unknown Return Packet:{sr.Message}";
                            if (CommonSettings.Write_To_Console)
                            {
                                Console.WriteLine(unknownReturnPacket);
                            }
                            SysDebug.WriteDebugWarning(unknownReturnPacket);
                        }
                        // A tag was found. A continuous drive is braked, stepping resumes, and the
                        // bay comes from the current X.
                        if (sr != null && sr.Message != string.Empty && rackClassID != "")
                        {
                            if (isFirmwarePollingMode)
                            {
                                Sampler.daltaRaSampler.Instance.Brake();
                            }
                            isFirmwarePollingMode = false;
                            daltaRaSampler.Instance.GetPosition(false);
                            thisXpos = daltaRaSampler.Instance.mm_X;
                            // GetRackPositionFromXpos gives a 1-based bay. Example: X 113.48 gives
                            // (113.48 + 11 - 3.48) / 55 = 2.2, which is bay 3.
                            int nextXpos = GetRackPositionFromXpos(thisXpos);

                            if (fromWorkflowRun && int.Parse(rackClassID) > 7000
                                && GetSerialNumber(rackClassID, nextXpos) == serial_num_status.NOT_RETRIEVED)
                            {
                                // Failsafe: return the foot back to a safe park position.
                                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, 21f, Speed.Z, 20f, Speed.F, -1, 0f, Speed.G, -1,
                                    -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                                MoveCommands.Instance.MultiMove(-1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                    0f, Speed.R, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR); // back to parallel to the diag.

                                MoveCommands.Instance.MultiMove(400f, Speed.X, 160f, Speed.Y, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                    -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);

                                scanResult = $"{"Cannot retrieve Serial Number from Vortex Mixer"} at position {nextXpos}" + "\n" + "Try running workflow again" + "\n" + "If problem persists please contact daltaRa Technical Support";
                                AbortScan();
                                break;
                            }


                            // Not at the end of the scan?
                            if (thisXpos > -10)
                            {
                                var classId = GetRackClassFromRFIDResponse();
                                string serial = "-";

                                // Update front deck
                                if (FrontDeckAccessory(frontDeckAccessoryList, classId, nextXpos))
                                {
                                    accessoryPositions.Add(thisXpos.ToString() + ":" + classId + ":" + serial + ":" + (nextXpos - 1).ToString());
                                    /*Add deck index to be used for checking for vortex pass through*/
                                    daltaRaSampler.Instance.SoundBuzzer(50);
                                }

                                bool isRackIdStandardScanType = classId == "7505" || classId == "7506";
                                // For a class missing from the database, thisRFID.Index still
                                // holds the previous tag's index. The next index is the larger of
                                // that plus one and nextXpos, so the unknown rack's bay is stepped
                                // past.
                                if (SetRackRFID(fromWorkflowRun, nextXpos, isRackIdStandardScanType) == RFID_Status.NOT_IN_DATABASE)
                                {
                                    rackClassDoesNotExistMsg = MakeRackNotExistMessage(classId, nextXpos);

                                    thisRackclassIndex = thisRFID.Index + 1;
                                    if (nextXpos > thisRackclassIndex)
                                        thisRackclassIndex = nextXpos;
                                }
                                else
                                {
                                    // The next 0-based bay to read is the one just past this
                                    // rack's span.
                                    thisRackclassIndex = thisRFID.Index + SysData.UofW.RackClasses.GetSingle(classId).MatSpan - 1;
                                }
                            }
                        }
                        else
                        {
                            // No tag here, so a continuous drive to the end is started once. Reads
                            // continue while it runs.
                            if (!isFirmwarePollingMode)
                            {
                                MoveCommands.Instance.MultiMove(scanEnd_X, scanSpeed, lastRFIDPosY, velocity_exp_y, firstRFIDPosY, velocity_exp_z, -1000f, -1000f, -1, -1000f, -1000f, -1,
                                    -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "None", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR); // Kick off the drive and scan
                                isFirmwarePollingMode = true;
                            }
                        }
                        // The status, the fault, and clearing the RFID record and buffer happen on
                        // every pass, whatever was read.
                        lastStatus = daltaRaSampler.Instance.GetStatus(daltaRaSampler.enumStatusDetection.Polled, true, true);
                        EnumFailureFault failure = daltaRaSampler.Instance.GetFault(false);
                        thisRFID.Clear(); // Clear this RFID
                        clearRFIDBuffer();



                        // A bumper fault that the workflow run has not handled shows the bumper
                        // dialog and aborts.
                        if (failure == EnumFailureFault.BUMPER && !BumperFaultHandledByWorkflowRun())
                        {
                            scanResult = ShowBumperMessage();
                            AbortScan();
                            break;
                        }
                        // An RFID read that did not complete successfully shows the RFID error
                        // dialog and aborts.
                        if (sr != null && sr.CompletionCode != CompletionCode.SUCCESS)
                        {
                            scanResult = ShowRFIDMessage();
                            AbortScan();
                            break;
                        }
                        if (lastStatus == EnumStateMachine.FAULT)
                        {
                            scanResult = "cancelled";
                            AbortScan();
                            break;
                        }
                        
                        // During a continuous drive the loop runs until IDLE, an abort or the end
                        // X. When stepping it keeps going and leaves only through its breaks.
                        if (isFirmwarePollingMode)
                        {
                            inProgress = lastStatus != EnumStateMachine.IDLE && aborted == false && Compare.IsNotSame(daltaRaSampler.Instance.mm_X, scanEndX);
                        }
                        else
                        {
                            inProgress = true;
                        }
                    } while (inProgress);
                } while (lastStatus != EnumStateMachine.IDLE && aborted == false && Compare.IsNotSame(daltaRaSampler.Instance.mm_X, scanEndX));
                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine("############## END SCAN ################");
                }

                // Stops any motion still in progress before the hardware is restored.
                daltaRaSampler.Instance.Abort();
                Graphic(EnumGraphicCommandID.SetNUmberOfMarkers, new[] { "0" });


                // Debug log of the frequency measures during the rack scan procedure
                RFID.Instance.GetCoilFrequency("  End Rack Scan");

                Sampler.daltaRaSampler.Instance.SetHardware(12, 0); // disable RFID before the Foot rotates

                daltaRaSampler.Instance.FootRotateEnable(true); //restore back orientation to align foot parallel to main diagonal

                // When no accessories were found and nothing aborted, the racks are saved right
                // after this. Otherwise StartRackScan(bool) saves them after the accessory pass.
                daltaRaSampler.Instance.GetPosition(true);
                
                // Write data to DB
                if (!aborted && accessoryPositions.Count == 0)
                {
                    // Update installed racks in database
                    SaveUpdatedRacks();
                }
            }
            catch (StoppedException e)
            {
                // Stops are passed on as a new StoppedException with the same message, skipping
                // the bumper and generic handling.
                throw new StoppedException(e.Message);
            }
            catch (Exception ex)
            {
                // Handle Bumper error message
                EnumFailureFault failure = daltaRaSampler.Instance.GetFault(false);
                // A bumper exception or fault shows the bumper dialog unless the workflow run has
                // handled it. Any other exception is logged and rethrown as "Failed to Scan
                // Racks".
                if (ExceptionHandler.IsBumperException(ex.Message) || failure == EnumFailureFault.BUMPER)
                {
                    if (!BumperFaultHandledByWorkflowRun())
                        scanResult = ShowBumperMessage();
                }

                else
                {
                    string msg = $"Failed to Scan Racks ( {ex.Message} )";
                    SysDebug.WriteDebugInfo(msg);
                    Console.WriteLine(msg);
                    throw new Exception(msg);
                }
            }
            finally
            {
                // Polling is switched off and the earlier smooth-move multiplier restored, but
                // only when polling was in use.
                if (firmwarePollingAvailable)
                {
                    SetFirmwareRFIDPolling(0);
                    if (useRackRFIDPulsePolling)
                    {
                        SetSmoothMove(initialMoveMultiplierValue);
                    }
                }
                Sampler.daltaRaSampler.Instance.SetHardware(12, 0); // disable RFID before the Foot rotates
                daltaRaSampler.Instance.FootRotateEnable(true); // restore back orientation to align foot parallel to main diagonal
                // A bumper fault still present at the end sets the dialog result here as well,
                // unless the workflow run has handled it.
                if (daltaRaSampler.Instance.GetFault(false) == EnumFailureFault.BUMPER && !BumperFaultHandledByWorkflowRun())
                {
                    scanResult = ShowBumperMessage();
                }
                Speed.Use_Synchronised_Moves = workflowRunEnabled;
                Sampler.Calibration.Instance.ApplyCalibration = true;
                OnExecuted();
                double runTime = sw.ForceStopInternal();
                sw.Stop($"{sw.Make_RealVsEstimate_ComparisonString("StartRackScan() in ScanRacksCommands.cs", WF_RUN_TIME.GetRackScanTime(), runTime)}");
            }
            return accessoryPositions;
        }

        /// <summary>
        /// Moves to the bay's read point and reads with GetRFIDResponseWithClassID(true), storing
        /// the response in sr. It returns the decoded class or "".
        /// </summary>
        private string MoveToExpectedRFIDPositionAndGetRackClass(int rackIndex, float offsetForRackRFID)
        {
            MoveToExpectedRFIDReadPosition(rackIndex, offsetForRackRFID);
            sr = Sampler.RFID.Instance.GetRFIDResponseWithClassID(true);
            return GetRackClassFromRFIDResponse();
        }
        /// <summary>
        /// X = rackIndex * 55 + offset, at 5% of the X speed. Example: bay 2 with offset 26.48 goes
        /// to 136.48.
        /// </summary>
        private void MoveToExpectedRFIDReadPosition(int rackIndex, float offsetForRackRFID)
        {
            float xPos = rackIndex * BAY_WIDTH + offsetForRackRFID; // Will look at base position + RFID offset of the bay
            MoveCommands.Instance.MultiMove(xPos, Speed.X * 0.05f, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "All", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
        }


        /// <summary>
        /// Each version gets up to four reads, and replies that report a closed port, an exception,
        /// no connection or a fail count are skipped. Dashes are removed before parsing, so "1-74"
        /// becomes 174. If every read fails, the ref value is left unchanged. A test mode string
        /// that starts with the compatibility marker overrides both values with its second and
        /// third '|' fields.
        /// </summary>
        public void GetFirmwareVersions(ref int main__, ref int p__)
        {
            string p = "";
            string m = "";
            int mainListenFeatureTimeoutTimesCount = 0;
            do
            {
                m = daltaRaSampler.Instance.GetFirmwareInfo(1);
                if (!(m == "Serial Port Closed" || m == "" || m.Contains("[EXCEPTION]") || m.Contains("Open but not connected") || m.Contains("Fail Count:")))
                {
                    main__ = Convert.ToInt32(m.Replace("-", ""));
                    break;
                }
            } while (mainListenFeatureTimeoutTimesCount++ < 3);
            mainListenFeatureTimeoutTimesCount = 0;
            do
            {
                p = daltaRaSampler.Instance.GetFirmwareInfo(2);
                if (!(p == "Serial Port Closed" || p == "" || p.Contains("[EXCEPTION]") || p.Contains("Open but not connected") || p.Contains("Fail Count:")))
                {
                    p__ = Convert.ToInt32(p.Replace("-", ""));
                    break;
                }
            } while (mainListenFeatureTimeoutTimesCount++ < 3);

            if (App.Mode.Contains(UnitTestingVariables.test_FirmwareVersionCompatible + "|"))
            {
                m = App.Mode.Split('|')[1];
                p = App.Mode.Split('|')[2];
                main__ = Convert.ToInt32(m.Replace("-", ""));
                p__ = Convert.ToInt32(p.Replace("-", ""));
            }
        }

        /// <summary>
        /// Sends "H,-1000,&lt;multiplier&gt;" after draining the buffer, then waits sleep ms. It
        /// returns the reply, or null when there is none or it starts with "?".
        /// </summary>
        public SamplerResponse SetSmoothMove(int smoothMoveMultiplier, int sleep = 50)
        {
            // H,-1000,<multiplier>
            ClearRFIDBuffer();
            daltaRaSampler.Instance.SendCommand_Command("H," + "-1000" + "," + smoothMoveMultiplier);
            System.Threading.Thread.Sleep(sleep);
            SamplerResponse sr = RFID.Instance.GetRFIDResponse();
            if (sr == null || sr.Message.StartsWith("?"))
            {
                return null;
            }
            return sr;
        }

        /// <summary>
        /// Sends "v,3,&lt;state&gt;", where 1 turns firmware RFID polling on and 0 turns it off,
        /// and handles the reply the same way as SetSmoothMove.
        /// </summary>
        public SamplerResponse SetFirmwareRFIDPolling(int state, int sleep = 50)
        {
            // v,3,<state>
            ClearRFIDBuffer();
            daltaRaSampler.Instance.SendCommand_Command("v" + "," + "3" + "," + state);
            System.Threading.Thread.Sleep(sleep);
            SamplerResponse sr = RFID.Instance.GetRFIDResponse();
            if (sr == null || sr.Message.StartsWith("?"))
            {
                return null;
            }
            return sr;
        }

        public bool FirmwarePollingAvailable()
        {
            int minVer = 174;
            int msmVer = 151;

            int sp__ = 0;
            int mp__ = 0;
            // The first ref receives the main version and the second the other one. Polling needs
            // the second to be at least 174 and the main one at least 151, and unreadable versions
            // stay 0, which gives false.
            GetFirmwareVersions(ref mp__, ref sp__);
            if ((sp__ < minVer) || (mp__ < msmVer))
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads once, and reads a second time only when the first read returned text. So at most
        /// two buffered responses are discarded.
        /// </summary>
        private void clearRFIDBuffer()
        {
            SamplerResponse sr = Sampler.RFID.Instance.GetRFIDResponse();
            if (sr != null && sr.Message.Length > 0)
            {
                sr = Sampler.RFID.Instance.GetRFIDResponse();
            }
        }
        /// <summary>
        /// Accepts a serial only when two reads in a row give the same 4-character value. There is
        /// one first read and up to 11 more inside the loop. The serial and class are stored at the
        /// 0-based bay only when that bay has an over-rack class, but RETRIEVED is returned either
        /// way.
        /// </summary>
        private ScanRacksCommands.serial_num_status GetSerialNumber(string checkClass, int rackPositon, bool adjustToOptimalScanPosition = true)
        {
            string serialNumber = "";
            string prevSerial = "";

            clearRFIDBuffer();
            SamplerResponse sr = Sampler.RFID.Instance.GetRFID_SNo(50);
            serialNumber = GetAccessorySerialNumber(sr, checkClass);

            int numberOfRetries = 10; // Retry 10 times.
            do
            {
                clearRFIDBuffer();
                sr = Sampler.RFID.Instance.GetRFID_SNo(50);
                prevSerial = GetAccessorySerialNumber(sr, checkClass);
                if (prevSerial.Length == 4 && serialNumber == prevSerial)
                {
                    int position = rackPositon - 1;
                    if (AppGlobals.VortexMixer.GetOverRackClassID(position).Length > 0)
                    {
                        if (CommonSettings.Write_To_Console)
                        {
                            Console.WriteLine("Add to Vortex Mix Serials : {0}", serialNumber);
                        }
                        AppGlobals.VortexMixer.AddSerial(serialNumber, position);
                        AppGlobals.VortexMixer.AddVortexClass(checkClass, position); // stored by position. which means casting ClassID is possible later on.
                    }

                    return serial_num_status.RETRIEVED;
                }
                serialNumber = prevSerial;
            } while (numberOfRetries-- > 0);

            // Error Message here
            string error = $"No Vortex Mixer Serial recorded for rack: {checkClass} At Deck Pos: {rackPositon}";
            Console.WriteLine(error);
            SysDebug.WriteDebugError(error);

            return serial_num_status.NOT_RETRIEVED;
        }

        // When bumper error is shown
        private string ShowBumperMessage()
        {
            ExitApp();
            if (!BumperFaultHandledByWorkflowRun())
            {
                var ret = Sampler.daltaRaSampler.Instance.ShowBumperFaultMessage();
                if (ret != "Cancel")
                    return "rescan";
                else
                    return "cancelled";
            }
            else
                return "";
        }

        private void ExitApp()
        {
            daltaRaSampler.StopRunningAccessories();
            Helpers.ShowShutdownDialog();
        }

        /// <summary>
        /// Any reply other than "Cancel" means rescan.
        /// </summary>
        private string ShowRFIDMessage()
        {
            string ret = Sampler.daltaRaSampler.Instance.ShowRFIDErrorMessage();
            if (ret != "Cancel")
                return "rescan";
            else
                return "cancelled";
        }

        private string MakeRackNotExistMessage(string rackID, int rackPosition)
        {
            return String.Format("Rack Class:{0} at position {1} does not exist in system. Please remove from deck.\n\nPress 'Ok' to scan again or 'Cancel' to abort", rackID, rackPosition);
        }

        /// <summary>
        /// Clears the current RFID record, sets the detect X to -1000 and drains the buffer,
        /// draining again when the first drain reports a problem.
        /// </summary>
        private void ResetScan(ref float rackDetectX, ref bool getPos, ref SamplerResponse sr)
        {
            getPos = false;

            thisRFID.Clear();
            rackDetectX = -1000f;
            if (ClearRFIDBuffer(ref sr) != 0)
            {
                ClearRFIDBuffer(ref sr);
            }
        }

        /// <summary>
        /// Two stages, each one read plus one retry after 100 ms. It returns 1 when the first stage
        /// fails twice, 2 when the second stage fails twice, and 0 otherwise. sr keeps the last
        /// response.
        /// </summary>
        int ClearRFIDBuffer(ref SamplerResponse sr)
        {
            sr = Sampler.RFID.Instance.GetRFIDResponse();
            if (sr == null || sr.CompletionCode != CompletionCode.SUCCESS)
            {
                System.Threading.Thread.Sleep(100);
                sr = Sampler.RFID.Instance.GetRFIDResponse();
                if (sr == null || sr.CompletionCode != CompletionCode.SUCCESS)
                {
                    return 1;
                }
            }
            System.Threading.Thread.Sleep(100);
            sr = Sampler.RFID.Instance.GetRFIDResponse();
            if (sr == null || sr.CompletionCode != CompletionCode.SUCCESS)
            {
                System.Threading.Thread.Sleep(100);
                sr = Sampler.RFID.Instance.GetRFIDResponse();
                if (sr == null || sr.CompletionCode != CompletionCode.SUCCESS)
                {
                    return 2;
                }
            }
            return 0;
        }

        /// <summary>
        /// Decodes the shared sr field. It returns "" when there is no 8-character message or
        /// neither half is "0000", and otherwise the other half, so "00000050" gives "0050". Unlike
        /// GetRackClassIdFromSamplerResponse it never returns "?".
        /// </summary>
        private string GetRackClassFromRFIDResponse()
        {
            if (sr == null || sr.Message.Length != 8)
            {
                return "";
            }
            if (!sr.Message.StartsWith("0000") && !sr.Message.EndsWith("0000"))
            {
                return "";
            }
            if (sr.Message.StartsWith("0000"))
            {
                return sr.Message.Substring(4, 4);
            }
            if (sr.Message.EndsWith("0000"))
            {
                return sr.Message.Substring(0, 4);
            }
            return "";
        }

        /// <summary>
        /// A serial is accepted only in the form "0000xxxx" where xxxx differs from the accessory
        /// class. With class 7505, "00007505" gives "" and "00001234" gives "1234". "00000000",
        /// "xxxx0000" and other lengths give "".
        /// </summary>
        private string GetAccessorySerialNumber(SamplerResponse sr_, string accessoryClassID)
        {
            if (sr_ == null || sr_.Message == string.Empty)
            {
                return "";
            }
            if(sr_.Message == "00000000" || sr_.Message.Length != 8)
            {
                return "";
            }
            if (sr_.Message.StartsWith("0000"))
            {
                if(sr_.Message.Substring(4, 4) == accessoryClassID)
                {
                    return ""; // Still the same class id being read, not a proper serial number.
                }
                return sr_.Message.Substring(4, 4);
            }
            if (sr_.Message.EndsWith("0000"))
            {
                return "";
            }
            return "";
        }

        /// <summary>
        /// Decodes sr into thisRFID.Class. An undecodable tag becomes "?" and the "C" command is
        /// sent. A class missing from the database returns NOT_IN_DATABASE before Index or Pos are
        /// updated. A known class sets the 1-based Index and X Pos, writes an audit entry and hands
        /// over to UpdateRacks.
        /// </summary>
        private RFID_Status SetRackRFID(bool fromWorkflowRun, int rackPosition, bool isStandardScanType = false)
        {
            if (sr == null || sr.Message == string.Empty)
            {
                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine("RACK RFID TAG: Class not found for rack at pos {0} = index {1}", thisRFID.Pos, thisRFID.Index);
                }
                return RFID_Status.NO_DATA_FROM_SAMPLER;
            }

            if (!sr.Message.StartsWith("0000") && !sr.Message.EndsWith("0000"))
            {
                thisRFID.Class = "?";
                daltaRaSampler.Instance.SendCommand_Command("C");
            }
            else if (sr.Message.StartsWith("0000"))
            {
                thisRFID.Class = sr.Message.Substring(4, 4);
            }
            else if (sr.Message.EndsWith("0000"))
            {
                thisRFID.Class = sr.Message.Substring(0, 4);
            }

            if (thisRFID.Class != string.Empty)
            {
                var rackClass = SysData.UofW.RackClasses.GetSingle(thisRFID.Class);
                
                if (rackClass == null)
                {
                    thisRFID.Class = "";
                    if (CommonSettings.Write_To_Console)
                    {
                        var msg = $"RACK RFID TAG: Class not found for rack at pos {thisRFID.Pos} = index {thisRFID.Index} [Rack RFID may be new and may require encoding by PROJECT1]";
                        Console.WriteLine(msg);
                        _auditTrailService.ReportAction("Scan", "Racks", EnumAuditEventLabel.error.ToString(), new[] { msg });
                    }

                    return RFID_Status.NOT_IN_DATABASE;
                }


                thisRFID.SerialNo = string.Empty;
                thisRFID.Index = rackPosition;

                // Example: Index 3 with an X tag offset of 3.48 gives Pos = 2 * 55 + 3.48 =
                // 113.48.
                thisRFID.Pos = (thisRFID.Index - 1) * BAY_WIDTH + rackClass.GetTagOffset("X");

                var message = $"RACK RFID TAG: Class {thisRFID.Class} at pos {thisRFID.Pos} = index {thisRFID.Index}";
                var auditMsg = $"'{rackClass.Name}' at position {thisRFID.Index}";
                _auditTrailService.ReportAction("Scan", "Racks", EnumAuditEventLabel.info.ToString(), new[] { auditMsg });
                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine(message);
                }
            }

            bool updateRacksOk = UpdateRacks(fromWorkflowRun, !isStandardScanType);
            if (!updateRacksOk)
            {
                return RFID_Status.UNKNOWN;
            }
            return RFID_Status.OK;
        }

        /// <summary>
        /// Decodes resp into thisRFID the same way SetRackRFID decodes sr, but it takes a 0-based
        /// deck index and skips the database check before reading the tag offset. It returns
        /// UpdateRacks' result.
        /// </summary>
        private bool SetAccSubRackRFID(SamplerResponse resp, int deckIndex, bool fromWorkflowRun)
        {
            if (resp == null || resp.Message == string.Empty)
            {
                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine("RACK RFID TAG: Rack Class not found for rack at pos {0} = index {1}", thisRFID.Pos, thisRFID.Index);
                }
                return false;
            }
            if (!resp.Message.StartsWith("0000") && !resp.Message.EndsWith("0000"))
            {
                thisRFID.Class = "?";
                daltaRaSampler.Instance.SendCommand_Command("C");
            }
            else if (resp.Message.StartsWith("0000"))
            {
                thisRFID.Class = resp.Message.Substring(4, 4);
            }
            else if (resp.Message.EndsWith("0000"))
            {
                thisRFID.Class = resp.Message.Substring(0, 4);
            }

            if (thisRFID.Class != string.Empty)
            {
                thisRFID.SerialNo = string.Empty;
                thisRFID.Index = deckIndex + 1;

                thisRFID.Pos = (thisRFID.Index - 1) * BAY_WIDTH + SysData.UofW.RackClasses.GetSingle(thisRFID.Class).GetTagOffset("X");
                if (CommonSettings.Write_To_Console)
                {
                    Console.WriteLine("RACK RFID TAG: Class {0} at pos {1} = index {2}", thisRFID.Class, thisRFID.Pos, thisRFID.Index);
                }
            }
            return UpdateRacks(fromWorkflowRun);
        }

        /// <summary>
        /// Builds 23 empty slots, indexes 0 to 22, with DbRack.CreateNull. Each accessory stored
        /// with a position fills its slot with its ID, class and default object height.
        /// </summary>
        public List<DbRack> ResetRacks()
        {
            List<DbRack> racksToReturn = new List<DbRack>();
            racksToReturn.Clear();
            for (int i = 0; i <= 22; i++)
            {
                DbRack rack = DbRack.CreateNull(i);
                racksToReturn.Add(rack);
            }
            // Update with any existing accessories
            List<DbAccessory> installedAccessories = new List<DbAccessory>();
            List<DbAccessory> accessoryInventory = SysData.UofW.Accessories.GetAll().ToList();
            
            foreach (DbAccessory acc in accessoryInventory)
            {
                if (acc.Position > -1)
                {
                    racksToReturn[acc.Position].RackID = acc.AccessoryID;
                    racksToReturn[acc.Position].ClassID = acc.ClassID;
                    racksToReturn[acc.Position].Position = acc.Position;
                    racksToReturn[acc.Position].Index = acc.Position;
                    racksToReturn[acc.Position].IsUsedByWorkflow = false;
                    racksToReturn[acc.Position].IsInstalled = true;
                    racksToReturn[acc.Position].DefaultObjectHeight = acc.AccessoryClass.RackClass.DefaultObjectHeight;
                    racksToReturn[acc.Position].ObjHeight = acc.AccessoryClass.RackClass.DefaultObjectHeight;
                }
            }
            return racksToReturn;
        }

        /// <summary>
        /// Accepts the RFID/RackClass Information and Updates the Scanned Racks Collection.
        /// </summary>
        /// <param name="fromWorkflowRun">Determines whether this step of execution is from the workflow run or not.</param>
        /// <returns>Boolean value true/false according to whether the racks are updated successfully or not.</returns>
        private bool UpdateRacks(bool fromWorkflowRun, bool soundBuzzer = true)
        {
            // The returned flag is true both for an unidentified "?" rack and for a recorded known
            // rack, and false otherwise. SetRackRFID maps true to OK and false to UNKNOWN.
            bool hasRackUpdateError = false;
            // Check if Rack is valid or not
            bool rackExists = SysData.UofW.RackClasses.Contains(thisRFID.Class);
            bool hasSerial = thisRFID.SerialNo != "";

            // An unidentified rack shows an abort message and drives the foot toward scanEnd_X at
            // scanSpeed.
            if (thisRFID.Class == "?")
            {
                SysDebug.WriteDebugError($"The rack type at position {thisRFID.Index} is not registered.");
                hasRackUpdateError = true;
                wfGraphicRouter.FireCommand(EnumGraphicCommandID.C_UserResponse1Btn, $"Aborting Scan.\nUnidentified Rack at position {thisRFID.Index}.\nPlease replace with known rack before running rack scan again.");
                MoveCommands.Instance.MultiMove(scanEnd_X, scanSpeed, -1000f, -1000f, -1000f, -1000f, -1000f, -1000f, -1, -1000f, -1000f, -1,
                    -1000f, -1000f, -1, -1000f, -1000f, -1, -1000f, 0f, -1000f, 0f, "None", daltaRaSampler.FootMoveMode.NORMALSPEEDONBEAR);
            }
            else if (rackExists)
            {
                // The tag index is 1-based, and the slot and RackID use the 0-based position.
                // Class 0050 at index 3 gives RackID "0050-2".
                int rackPosition_0Base = thisRFID.Index - 1;
                scannedRacks[rackPosition_0Base].ClassID = thisRFID.Class;
                scannedRacks[rackPosition_0Base].RackID = $"{scannedRacks[rackPosition_0Base].ClassID}-{rackPosition_0Base}";
                scannedRacks[rackPosition_0Base].Position = rackPosition_0Base;
                scannedRacks[rackPosition_0Base].IsInstalled = true;
                scannedRacks[rackPosition_0Base].IsUsedByWorkflow = false;
                var rackDefinition = SysData.UofW.RackClasses.GetSingle(thisRFID.Class);
                // Only a standalone scan resets object heights to the class default. A workflow
                // run keeps the heights it has set.
                if (!fromWorkflowRun)
                {
                    scannedRacks[rackPosition_0Base].ObjHeight = rackDefinition.DefaultObjectHeight;
                    scannedRacks[rackPosition_0Base].DefaultObjectHeight = rackDefinition.DefaultObjectHeight;
                }

                rackDefinition.Rack_IsAvailable = true;
                SysData.UofW.RackClasses.SaveChanges();

                wfGraphicRouter.FireCommand(EnumGraphicCommandID.AddRack, $"{thisRFID.Class},{rackPosition_0Base},{thisRFID.SerialNo}");
                hasRackUpdateError = true;
                if(soundBuzzer)
                    Sampler.daltaRaSampler.Instance.SoundBuzzer(50);
            }
            else if (CommonSettings.Write_To_Console)
            {
                Console.Write("?????");
            }
            return hasRackUpdateError;
        }

        /// <summary>
        /// Clears the stored racks and then adds every scanned rack whose RackID is not yet stored.
        /// An empty workflow rack list is first padded with one null per scanned slot.
        /// </summary>
        private void SaveUpdatedRacks()
        {
            DeleteAllDataBaseRacks();

            if (DeckData.gWFRacks.Count == 0)
                for (int i = 0; i < scannedRacks.Count; i++) DeckData.gWFRacks.Add(null);

            int i2 = -1;
            foreach (var rack in scannedRacks)
            {
                if (!SysData.UofW.Racks.Contains(rack.RackID))
                {
                    SysData.UofW.Racks.Add(rack);
                    // i2 advances only for racks that are added. So workflow rack slots are filled
                    // in the order of the additions, not by scanned index, and only slots that are
                    // still null are filled.
                    if ((i2 = i2 + 1) < DeckData.gWFRacks.Count && DeckData.gWFRacks[i2] == null)
                    {
                        DeckData.gWFRacks[i2] = new DbRack();
                        DeckData.gWFRacks[i2] = rack;
                    }
                }
            }
            SysData.UofW.Racks.SaveChanges();
            GraphicStatus("Rack Scan Completed");

        }

        /// <summary>
        /// Returns the 1-based deck position of the rack at the X coordinate provided.
        /// </summary>
        /// <param name="xpos">The X axis coordinate.</param>
        public int GetRackPositionFromXpos(float xpos)
        {
            // Uses the default tag offset and returns the nearest bay plus one.
            var deckPositions = GetClosestRackIndexesFromXpos(xpos, DEFAULT_RFID_X_OFFSET);

            return deckPositions.Item1 + 1;
        }

        /// <summary>
        /// X = 0 gives (0, 0). The closest bay comes from (x + 11 - offset) / 55, rounded up only
        /// when the fraction is above 0.5 and clamped to 0..15. The second bay comes from x / 55
        /// rounded the same way, then moved to its ceiling or floor to differ from the first where
        /// possible.
        /// </summary>
        public Tuple<int, int> GetClosestRackIndexesFromXpos(float xpos, float rackRFIDXOffset)
        {
            if (xpos == 0)
                return Tuple.Create(0, 0);
            
            var rawIndex = xpos / BAY_WIDTH;
            // convert to bay widths, shifting the position so it is relative to the RFID tag
            var xIndex = (xpos + 11 - rackRFIDXOffset) / BAY_WIDTH; 
            // A fraction of exactly 0.5 rounds down. Example: x 170 with offset 3.48 gives 177.52
            // / 55 ≈ 3.23, so the closest bay is 3.
            var indexOfClosestWorkingbay = ((xIndex % 1) > 0.5) ? (int)Math.Ceiling(xIndex) : (int)Math.Floor(xIndex);
            indexOfClosestWorkingbay = Math.Max(0, Math.Min(indexOfClosestWorkingbay, 15));
            var rawIndexToUse = ((rawIndex % 1) > 0.5) ? (int)Math.Ceiling(rawIndex) : (int)Math.Floor(rawIndex);
            // pick a second candidate that differs from the closest index where possible
            if (rawIndexToUse == indexOfClosestWorkingbay)
            {
                rawIndexToUse = (int)Math.Ceiling(rawIndex);
            }
            if(rawIndexToUse == indexOfClosestWorkingbay)
            {
                rawIndexToUse = (int)Math.Floor(rawIndex);
            }
            rawIndexToUse = Math.Max(0, Math.Min(rawIndexToUse, 15));
            var s = $"Rack pos X: {xpos}, Bay Percentage Limit: {0.5f}, Adjusted Raw Index: {xIndex}," +
            $" Mod Value (Adjusted Raw Index): {xIndex % 1}, Closest Index: {indexOfClosestWorkingbay}, " +
            $"Raw Index: {rawIndex}, Mod Value (Raw Index): {rawIndex % 1}, Second Closest Index: {rawIndexToUse}";
            SysDebug.WriteDebug(s);
            if (CommonSettings.Write_To_Console)
            {
                Console.WriteLine(s);
            }

            return Tuple.Create(indexOfClosestWorkingbay, rawIndexToUse);
        }

        /// <summary>
        /// True only when the dialog message is one of the three bumper markers the workflow run
        /// sets, which means it has already dealt with the fault.
        /// </summary>
        private bool BumperFaultHandledByWorkflowRun()
        {
            var dialogmessage = daltaRa.Common.Msg.dialogMessage;

            if (dialogmessage != "AlreadyHandledBumperFault" &&
                dialogmessage != "SCAN.ABORTED_AlreadyHandledBumperFault" &&
                dialogmessage != "WaitingForBumperFaultReply")
            {
                return false;
            }
            else
            {
                return true;
            }
        }

        #endregion
    }
}
