using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using TelroLix.Helpers;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Class to hold information about a task deck group.
    /// </summary>
    public class wfDeckGroup : TelroLix.Core.ObservableObject, IDisposable
    {
        #region FIELDS

        //m_color field default value
        public const string K_DEFAULT_COLOR_NAME = "Red";

        // set to the min above the base
        // was 1.9, but this was in absolute space, now we have to know whether to use the base needle
        // length limit of 12.25 or the Air 40 needle limit of 14.5.  Incidently, because this is in absolute
        // space, 1.9 is only good for the Air 40, so we do not know if we are at the right height later.
        public const float MIN_NEEDLE_TO_BASE_OFFSET = 0f;		// was 1.9f - need to allow the needle to touch the bottom of the vessel.
        private bool m_recordBarCodes = false;

        private int m_currentPosIndex, m_groupIndex, m_objCount;
        private wfObjGroup m_DeckObjects = null;
        private Color m_color = Color.FromName(K_DEFAULT_COLOR_NAME);
        private int m_endRack = 0, m_endPos = 0, m_groupEndRack = 0, m_groupEndPos = 0;
        public float m_longestCartridge = 0; //User for PacketTubes to determine the object coming first
        private string m_name = string.Empty;
        private string m_taskGroupName = string.Empty;
        private int m_startRack = 0, m_startPos = 0, m_groupStartRack = 0, m_groupStartPos = 0;
        private string m_groupTypeDetails = string.Empty;
        daltaRa.Common.EnumGroupIs m_groupTypeIs = daltaRa.Common.EnumGroupIs.None;
        List<daltaRa.Common.GroupTypeList> m_groupTypesAre = null;
        private bool m_needToPreScan = false;
        private string m_groupObjType = string.Empty;
        private string m_description = string.Empty;
        private bool m_PreScanned = false;
        private bool m_allowSetNextObject = true;
        /// <summary>
        /// -3 means never set; -2 means no group was found so no valid object exists.
        /// </summary>
        private int m_previousObjIndex = -3; // -3 indicates the object index has not been set at all, -2 indicates no group found, so no valid object exists
        /// <summary>
        /// This index holds the index in the group on which the action was last performed - either deck object dispense, mount, or subtool pickup. We initialize it to
        /// -1 so that all groups that we might dispense from, but don't mount or pick up a subtool from will indicate that no dispense has been done on
        /// the group, but once it is dispensed, the LastUsedObjIndex will be >= 0.  We could then add things like OBJ_BROUGHT_BACK and perform
        /// tome timing comparison to determine if the LastUsedObjIndex should be incremented by the CurrentObjIndex on bringback.  This
        /// is important because the bringback includes the movement all the way back to the beginning of the Group.
        /// We should do this for every movement that is part of a task that we want to track and reverse.
        /// </summary>
        private int m_lastUsedObjIndex = -1;
        /// <summary>
        /// Both -1 values mean nothing processed yet; NextObjIndex -3 means move straight to the
        /// target.
        /// </summary>
        private int m_currentObjIndex = -1, m_nextObjIndex = -3; // -3 indicates move directly to target;
        private bool m_newTube = false;
        private daltaRa.Database.DbRack m_currentRack = null;
        private int m_recoveryRackIndex = -1;
        private bool m_found = false;
        private bool m_isUsed = false;
        private bool m_groupPrevUsed = false;
        private bool m_groupPrevDispensed = false;
        private float m_needleToBaseOffset = -1;
        private float m_maxNeedleToBaseOffset = 0.0f;
        private daltaRa.Common.ToolData.EnumToolType m_prevUsedToolType = daltaRa.Common.ToolData.EnumToolType.NoToolSelected;
        private string m_prevUsedToolClass = "";
        private bool m_BarcodesRecorded = false;
        /// <summary>
        /// Pulled over from old math code to make sure we force proper ordering of touchoffs to positions within cartridge seats since
        /// the Piercer center would be shifted a bit for a plate.
        /// </summary>
        public bool ForceCenterTouchOff = false;
        public float TubeHeightCorrectionSetting = -1;
        public daltaRa.Common.EnumCapped init_ObjCapped = daltaRa.Common.EnumCapped.Yes;
        public daltaRa.Common.EnumCapped raw_objCapped = daltaRa.Common.EnumCapped.Yes;
        public daltaRa.Common.EnumEnableVolumeValidation init_EnableVolumeValidation = daltaRa.Common.EnumEnableVolumeValidation.Yes;
        public daltaRa.Common.EnumEnableVolumeValidation raw_EnableVolumeValidation = daltaRa.Common.EnumEnableVolumeValidation.Yes;

        public int prev_ValidationCount = 0;
        private int m_ValidationCount = 0;

        private bool m_tubeExists = true;
        private string m_rackClassID = string.Empty;
        private List<wfRack> m_racks = new List<wfRack>();
        private int m_foundObjects = 0; // keep track of the number of found objects
        private int max_ObjectUsedInTask = 0; // keep track of the max number of tubes used.

        public float TubeDeadVolumeNeedleInsert = -1;
        public float TubeDeadVolumeNeedleLength = -1;
        public float PiercerPos = -1;	// default is the base of the needle for regular needle and the aluminum tip for air40		// for the baseholder.
        private float m_tubeDeadVolume = -1;
        private float m_minTubeDeadVolume = -1;

        private int m_TotalObjUsedInTask = 0;

        /// <summary>
        /// -2 means not defined; -1 means undefined after a pickup or dropoff.
        /// </summary>
        public float currentPiercerPos = -2;			// -2 means not defined, -1 means undefined after pickup or dropoff.
        public float currentNeedleInsert = -2;			// -2 means not defined, -1 means undefined after pickup or dropoff.
        public float currentNeedleLength = -2;			// -2 means not defined, -1 means undefined after pickup or dropoff.
        public float currentNeedleToBaseOffset = -2;	// -2 means not defined, -1 means undefined after pickup or dropoff.

        daltaRa.Common.TaskData.GroupListData m_targetCapacityData = null;
        #endregion FIELDS

        public wfDeckGroup()
        {
            this.m_DeckObjects = new wfObjGroup();
            // Starts at index -1, so the first advance lands on object 0.
            this.ResetPosToDefaultStart();
        }

        #region PROPERTIES

        public string GroupObjType
        {
            get { return this.m_groupObjType; }
            set
            {
                this.OnPropertyChanging("GroupObjType");
                this.m_groupObjType = value;
                this.RaisePropertyChanged("GroupObjType");
            }
        }
        public int SerialPort { get; set; }

        public daltaRa.Common.EnumGroupIs GroupTypeIs
        {
            get { return this.m_groupTypeIs; }
            set
            {
                this.m_groupTypeIs = value;
            }
        }

        public List<daltaRa.Common.GroupTypeList> GroupTypesAre
        {
            get { return this.m_groupTypesAre; }
            set
            {
                this.m_groupTypesAre = value;
            }
        }

        /// <summary>
        /// A null list means the group has no types and returns false.
        /// </summary>
        public bool MyGroupTypesInclude(daltaRa.Common.EnumGroupIs grouptype)
        {
            if (this.GroupTypesAre == null)
            {
                return false;
            }

            foreach (daltaRa.Common.GroupTypeList glt in this.GroupTypesAre)
            {
                if (glt.GroupTypeIs == grouptype)
                {
                    return true;
                }
            }
            return false;
        }


        public bool CheckforPrevDeckgroupType(int groupIndex, int taskIndex, daltaRa.Common.EnumGroupIs groupType)
        {
            if (this.GroupTypesAre == null)
            {
                return false;
            }

            foreach (daltaRa.Common.GroupTypeList glt in this.GroupTypesAre)
            {
                // Stops at the first entry at or beyond both the given group and task index, so
                // only earlier entries in list order can match.
                if (glt.groupIndex >= groupIndex && glt.taskIndex >= taskIndex)
                {
                    return false;
                }
                if (glt.GroupTypeIs == groupType)
                {
                    return true;
                }
            }
            return false;
        }

        public bool NeedToPreScan
        {
            get { return this.m_needToPreScan; }
            set { m_needToPreScan = value; }
        }

        public bool PreScanned
        {
            get { return this.m_PreScanned; }
            set { m_PreScanned = value; }
        }

        public string StrGroupIndex
        {
            get { return string.Format("Group {0}", this.GroupIndex); }
        }

        public string Description
        {
            get { return this.m_description; }
            set { this.m_description = value; }
        }

        public Color Color
        {
            get { return this.m_color; }
            set
            {
                this.OnPropertyChanging("Color");
                this.m_color = value;
                this.RaisePropertyChanged("Color");
            }
        }
        public bool AllowSetNextObject
        {
            get { return this.m_allowSetNextObject; }
            set { this.m_allowSetNextObject = value; }
        }
        public int CurrentObjIndex
        {
            get { return this.m_currentObjIndex; }
            set
            {
                this.OnPropertyChanging("CurrentObjIndex");
                this.m_currentObjIndex = value;
                this.RaisePropertyChanged("CurrentObjIndex");
            }
        }
        /// <summary>
        /// This property holds the previous index for the deckgroup - it is incremented every time a new index is set, except
        /// when the index is set by the Restore() method.  This property is useful in the GetNextDeckObjectInfo() method, because
        /// it allows us to revert back after having calculates the next index.  
        /// </summary>
        public int PreviousObjIndex
        {
            get { return this.m_previousObjIndex; }
            set
            {
                this.OnPropertyChanging("PreviousObjIndex");
                this.m_previousObjIndex = value;
                this.RaisePropertyChanged("PreviousObjIndex");
            }
        }
        /// <summary>
        /// This property holds the index in the group on which the action was last performed - either deck object dispense, mount, or subtool pickup. We initialize it to
        /// -1 so that all groups that we might dispense from, but don't mount or pick up a subtool from will indicate that no dispense has been done on
        /// the group, but once it is dispensed, the LastUsedObjIndex will be >= 0.  We could then add things like OBJ_BROUGHT_BACK and perform
        /// tome timing comparison to determine if the LastUsedObjIndex should be incremented by the CurrentObjIndex on bringback.  This
        /// is important because the bringback includes the movement all the way back to the beginning of the Group.
        /// We should do this for every movement that is part of a task that we want to track and reverse.
        /// </summary>
        public int LastUsedObjIndex
        {
            get { return this.m_lastUsedObjIndex; }
            set
            {
                this.OnPropertyChanging("LastUsedObjIndex");
                this.m_lastUsedObjIndex = value;
                this.RaisePropertyChanged("LastUsedObjIndex");
            }
        }

        public int NextObjIndex
        {
            get { return this.m_nextObjIndex; }
            set
            {
                this.OnPropertyChanging("NextObjIndex");
                this.m_nextObjIndex = value;
                this.RaisePropertyChanged("NextObjIndex");
            }
        }

        public bool NewTube
        {
            get { return this.m_newTube; }
            set
            {
                this.m_newTube = value;
            }
        }

        public int CurrentPosIndex
        {
            get { return this.m_currentPosIndex; }
            set
            {
                this.OnPropertyChanging("CurrentPosIndex");
                this.m_currentPosIndex = value;
                this.RaisePropertyChanged("CurrentPosIndex");
            }
        }

        /// <summary>
        /// This method is used to set the rack index used when recovering from an error. This will only
        /// return a value that corresponds with the rack setting under two circumstances.  Either the group
        /// is a single rack (start and end the same), or the tube index (m_currentObjIndex) falls on the particular
        /// rack position of the rack index passed to the setter, in this method.  In general, if it is set, then
        /// this means that we are processing a group that spans more than one rack, and the rack to resume on
        /// (the recoveryRackIndex) is not the first rack in the group.
        /// </summary>
        public int RecoveryRackIndex
        {
            set
            {
                this.OnPropertyChanging("RecoveryRackIndex");
                this.m_recoveryRackIndex = value;
                this.RaisePropertyChanged("RecoveryRackIndex");
            }
        }

        public daltaRa.Database.DbRack CurrentRack
        {
            get
            {
                // The rack is looked up again only when it is null and the global rack list has
                // entries; otherwise null is returned.
                if (this.m_currentRack == null && daltaRa.Database.DeckData.gWFRacks != null && daltaRa.Database.DeckData.gWFRacks.Count > 0) // attempt to re-create it.
                {
                    // A recovery rack index set after an error takes precedence over the group's
                    // start rack.
                    if (this.m_recoveryRackIndex != -1)
                    {
                        this.m_currentRack = daltaRa.Database.DeckData.gWFRacks[this.m_recoveryRackIndex]; // we want to go back to the last recordStatus() index
                    }
                    else
                    {
                        this.m_currentRack = daltaRa.Database.DeckData.gWFRacks[this.m_startRack]; // was CurrentObjIndex / CurrentRack.Positions
                    }

                }
                return this.m_currentRack;
            }
            set
            {
                this.OnPropertyChanging("CurrentRack");
                this.m_currentRack = value;
                this.RaisePropertyChanged("CurrentRack");
            }
        }

        public bool IsAccessory
        {
            get
            {
                // this handles all the accessories
                if (CurrentRack != null)
                {
                    return CurrentRack.IsAccessory;
                }
                else
                {
                    // With no current rack the accessory flag comes from the rack class looked up
                    // by RackClassID.
                    daltaRa.Database.DbRackClass rclass = daltaRa.Data.SysData.UofW.RackClasses.GetSingle(this.RackClassID);
                    return rclass.IsAccessory;
                }
            }
        }
        public bool IsInstalledAccessory
        {
            get
            {
                // RackClassID must parse as an integer, or int.Parse throws.
                return int.Parse(RackClassID) > 7000 && StartRack > 15;
            }
        }
        public string CurrentAccessory { get; set; }

        public bool Found
        {
            get { return this.m_found; }
            set { this.m_found = value; }
        }
        public bool HasVolumeRange
        {
            get
            {
                daltaRa.Database.DbRackClass rclass = daltaRa.Data.SysData.UofW.RackClasses.GetSingle(this.RackClassID);
                return rclass.HasVolumeRange;
            }
        }

        /// <summary>
        /// IsUsed returns true if any RACK WITHIN the group was used in the current task (during the execution of the task).
        /// </summary>
        public bool IsUsed
        {
            get { return this.m_isUsed; }
            set { this.m_isUsed = value; }
        }

        /// <summary>
        /// GroupPrevUsed returns true if TEST has been Run Before and we have positions to process within the deckgroup (used for Test Running)
        /// </summary>
        public bool GroupPrevUsed
        {
            get { return this.m_groupPrevUsed; }
            set { this.m_groupPrevUsed = value; }
        }

        /// <summary>
        /// GroupPrevDispensed returns true if TEST has been Run Before and All the positions the group have been dispensed (used for Test Running)
        /// </summary>
        public bool GroupPrevDispensed
        {
            get { return this.m_groupPrevDispensed; }
            set { this.m_groupPrevDispensed = value; }
        }

        #endregion PROPERTIES

        /// <summary>
        /// Is Type
        /// </summary>
        /// <param name="type">type</param>
        /// <param name="pos">Position Index</param>
        /// <returns>true or false</returns>
        public bool IsType(string type, int pos = -1, bool updatePosition = true)
        {
            return CurrentRack.IsType(type, pos, updatePosition);
        }

        /// <summary>
        /// Return object type of the current position set
        /// </summary>
        /// <param name="pos">Current position</param>
        /// <returns>"Port" or "Filter" or "Syringe" or "Tube" or "Filter Syringe" or "Syringe without Needle" or "Undefined"</returns>
        public string ObjectTypeByPosition(int pos = -1)
        {
            if (pos == -1) { pos = this.StartPos; }
            return CurrentRack.ObjectTypeByPosition(pos);
        }

        public static readonly float DEFAULT_NEEDLE_TO_BASE_OFFSET = daltaRa.Data.SysData.UofW.Settings.GetSingle("NeedleToBaseOffset").SingleValue;
        private static readonly float MAX_NBOFFSET_VIAL_HEIGHT_PERCENTAGE = daltaRa.Data.SysData.UofW.Settings.GetSingle("MaxNeedleBaseOffsetVialHeightPercentage").SingleValue;

        #region METHODS
        #region METHODS - INHERITED
        #endregion METHODS - INHERITED
        #region METHODS - OVERRIDES

        /// <summary>
        /// With restoring false the objects and indices are reset to defaultStart; with restoring
        /// true the saved current index is kept and only the position is worked out again.
        /// </summary>
        public void ResetDeckGroup(int defaultStart, bool restoring = false)
        {
            int workpos = -1; // don't deceive yourself - we need to know if this is the case
            // Cleared in both paths, so a restore never resumes as a repeated test run.
            this.m_groupPrevUsed = false; // to handle TEST, where we want to resume at the last position tested
            if (!restoring)
            {
                this.ResetDeckObjects();	// sets things like ObjFound with it's defaults and the InTubeVolume with the SetTubeVolume (we need to repeat this for restore)

                this.m_currentObjIndex = defaultStart;
                // The next index is set to -1 here, not the -3 the field starts with.
                this.m_nextObjIndex = -1;
                workpos = defaultStart;
            }
            else
            {
                workpos = this.m_currentObjIndex; // restore the position
            }

            // A start of -1 maps to the group's first position, e.g. StartPos 5 and workpos -1
            // give CurrentPosIndex 5.
            if (workpos < 0) { workpos = 0; }
            this.m_currentPosIndex = this.StartPos + workpos;    // Tube position depends on the device type: need to revisit.
        }

        /// <summary>
        /// This should be used if we want get the remaining objects to process irrespective of the number that is actually to be processed.
        /// Two use cases: 1. In BusinessLayer#WFTaskGroup#UpdateAssignedVolumeStatus().
        /// 2. During AU Pre-Vision run and while viewing group status/Analysis.
        /// 3. Updating tube assigned volumes for Advanced program.
        /// </summary>
        /// <returns></returns>
        public int RemainingObjToProcess(bool onlyFoundObjects = false)
        {
            return this.RemainingObjToProcess(this.m_currentObjIndex, onlyFoundObjects);
        }
        public int RemainingObjToProcess(daltaRa.Common.EnumCapped capped, bool onlyFoundObjects = false)
        {
            return this.RemainingObjToProcess(this.m_currentObjIndex, capped, onlyFoundObjects);
        }
        public int RemainingObjToProcess(int startCount, bool onlyFoundObjects = false)
        {
            return RemainingObjToProcess(startCount, daltaRa.Common.EnumCapped.Yes, onlyFoundObjects, false);
        }
        /// <summary>
        /// Counts from startCount up to ValidationCount, so objects beyond the validation count are
        /// never counted; a negative startCount is treated as 0.
        /// </summary>
        public int RemainingObjToProcess(int startCount, daltaRa.Common.EnumCapped objCapped, bool onlyFoundObjects = false, bool onlyNotFoundObjects = false)
        {
            if (startCount < 0) { startCount = 0; }
            var count = 0;
            for (int j = startCount; j < this.ValidationCount; j++)
            {
                // In a repeated test run the count is of used objects, or of discarded ones when
                // onlyNotFoundObjects is set, instead of found objects.
                if (this.GroupPrevUsed)
                {
                    if (onlyNotFoundObjects)
                    {
                        // Throws when the validation count goes past the objects that exist, which
                        // would otherwise fail on the index below.
                        if (this.DeckObjects.Count == j)
                            daltaRa.Common.AppGlobals.ThrowInsufficientFiltersException(CurrentRack.RackClass.Type, this.StrGroupIndex);

                        if (this.DeckObjects[j].ObjDiscarded != daltaRa.Common.DeckGroups.EnumObjDiscarded.No)
                            count++;
                    }
                    else if (this.DeckObjects[j].ObjUsed == daltaRa.Common.DeckGroups.EnumObjUsed.Yes)
                        count++;
                }
                else if (onlyFoundObjects)
                {
                    if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Yes)
                    {
                        count++;
                    }
                }
                else
                {
                    // Unknown objects count as remaining here, and with caps not checked (No or
                    // Skip) every position counts whether found or not.
                    if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Yes || this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Unknown || objCapped == daltaRa.Common.EnumCapped.No || objCapped == daltaRa.Common.EnumCapped.Skip)
                    {
                        count++;
                    }
                }
            }
            return count;
        }
        public int EndRack
        {
            get { return this.m_endRack; }
            set
            {
                this.OnPropertyChanging("EndRack");
                this.m_endRack = value;
                this.RaisePropertyChanged("EndRack");
            }
        }
        public int EndPos
        {
            get { return this.m_endPos; }
            set
            {
                this.OnPropertyChanging("EndPos");
                this.m_endPos = value;
                this.RaisePropertyChanged("EndPos");
            }
        }
        public int GroupEndRack
        {
            get { return this.m_groupEndRack; }
            set
            {
                this.OnPropertyChanging("GroupEndRack");
                this.m_groupEndRack = value;
                this.RaisePropertyChanged("GroupEndRack");
            }
        }
        public int GroupEndPos
        {
            get { return this.m_groupEndPos; }
            set
            {
                this.OnPropertyChanging("GroupEndPos");
                this.m_groupEndPos = value;
                this.RaisePropertyChanged("GroupEndPos");
            }
        }
        public int GroupIndex
        {
            get { return this.m_groupIndex; }
            set
            {
                this.OnPropertyChanging("GroupIndex");
                this.m_groupIndex = value;
                this.RaisePropertyChanged("GroupIndex");
            }
        }
        public string Name
        {
            get { return this.m_name; }
            set
            {
                this.OnPropertyChanging("Name");
                this.m_name = value;
                this.RaisePropertyChanged("Name");
            }
        }

        public string TaskGroupName
        {
            get { return this.m_taskGroupName; }
            set
            {
                this.OnPropertyChanging("TaskGroupName");
                this.m_taskGroupName = value;
                this.RaisePropertyChanged("TaskGroupName");
            }
        }
        public int StartRack
        {
            get { return this.m_startRack; }
            set
            {
                this.OnPropertyChanging("StartRack");
                this.m_startRack = value;
                this.RaisePropertyChanged("StartRack");
            }
        }
        public int StartPos
        {
            get { return this.m_startPos; }
            set
            {
                this.OnPropertyChanging("StartPos");
                this.m_startPos = value;
                this.RaisePropertyChanged("StartPos");
            }
        }
        public int GroupStartRack
        {
            get { return this.m_groupStartRack; }
            set
            {
                this.OnPropertyChanging("GroupStartRack");
                this.m_groupStartRack = value;
                this.RaisePropertyChanged("GroupStartRack");
            }
        }
        public int GroupStartPos
        {
            get { return this.m_groupStartPos; }
            set
            {
                this.OnPropertyChanging("GroupStartPos");
                this.m_groupStartPos = value;
                this.RaisePropertyChanged("GroupStartPos");
            }
        }
        public float NeedleToBaseOffset
        {
            get { return this.m_needleToBaseOffset; }
            set
            {
                this.OnPropertyChanging("NeedleToBaseOffset");
                this.m_needleToBaseOffset = value;
                this.RaisePropertyChanged("NeedleToBaseOffset");
            }
        }
        public float MaxNeedleToBaseOffset
        {
            get
            {
                if (CurrentRack != null)
                {
                    // The limit is recomputed on every read whenever a rack exists, so a value set
                    // through the setter lasts only while CurrentRack is null. Example: object
                    // height 50 mm and a percentage setting of 0.5 give 25 mm.
                    m_maxNeedleToBaseOffset =
                        ((CurrentRack.ObjHeight > 0 ? CurrentRack.ObjHeight : CurrentRack.DefaultObjectHeight) * (MAX_NBOFFSET_VIAL_HEIGHT_PERCENTAGE));
                }
                return this.m_maxNeedleToBaseOffset;
            }
            set
            {
                this.OnPropertyChanging("MaxNeedleToBaseOffset");
                this.m_maxNeedleToBaseOffset = value;
                this.RaisePropertyChanged("MaxNeedleToBaseOffset");
            }
        }

        /// <summary>
        /// Order of precedence: the group's own offset, then the rack class offset, then the system
        /// default; a value of -1 means not set at each level.
        /// </summary>
        public float GetNeedleToBaseOffset(daltaRa.Database.DbRackClass rackClass = null)
        {
            float needleToBaseOffset = DEFAULT_NEEDLE_TO_BASE_OFFSET;
            if (rackClass == null)
            {
                rackClass = CurrentRack.RackClass;
            }

            if (this.m_needleToBaseOffset > -1)
            {
                needleToBaseOffset = this.m_needleToBaseOffset;
            }
            else if (rackClass.NeedleToBaseOffset > -1)
            {
                needleToBaseOffset = rackClass.NeedleToBaseOffset;
            }

            // The range check runs only when volume validation is on; an offset below 0 or above
            // MaxNeedleToBaseOffset then throws instead of being clamped.
            if (daltaRa.Common.AppGlobals.validateVolumes)
            {
                if (needleToBaseOffset < 0 || needleToBaseOffset > MaxNeedleToBaseOffset)
                {
                    throw new Exception(string.Format("The {0} value ({1}mm) for Group {2} {3} ",
                        GetNeedleBaseOffsetText(), needleToBaseOffset, this.m_groupIndex, this.m_name) +
                        string.Format("is out of range ({0}mm - {1}mm). ", 0f, MaxNeedleToBaseOffset) +
                        "Please use a value inside the range, in the Tube Editor.");
                }
            }

            return needleToBaseOffset;
        }

        /// <summary>
        /// Checks if the values are below the default value
        /// </summary>
        /// <returns>returns true if the needle base offst or sampling depths are below the default</returns>
        public bool CheckIfNeedleToBaseOffsetIsBelowDefaultValue(float needleToBaseOffset = -1)
        {
            // A value of -1 means no offset was passed, so the effective group offset is used, and
            // that call can throw when out of range.
            if (needleToBaseOffset == -1)
            {
                needleToBaseOffset = GetNeedleToBaseOffset();
            }
            if (needleToBaseOffset < GetDefaultNeedleToBaseOffset())
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns warning message to be shown to the users when the group's values are below the default values
        /// </summary>
        /// <returns></returns>
        public string GetNeedleToBaseOffsetWarningMessage()
        {
            string NeedleToBaseOffsetText = GetNeedleBaseOffsetText();
            return NeedleToBaseOffsetText + " WARNING " + Environment.NewLine + Environment.NewLine + " The " + NeedleToBaseOffsetText + " selected for Group " + this.m_groupIndex + " is below the recommended minimum value (" + GetDefaultNeedleToBaseOffset() + "mm) " +
                           Environment.NewLine + " so the needle may touch the bottom of the vial or any expected solids in the vial, causing needle blockage or damage.";
        }

        /// <summary>
        /// Returns default values
        /// </summary>
        /// <returns></returns>
        private float GetDefaultNeedleToBaseOffset()
        {
            // The default ignores the group's own offset and uses only the rack class value or the
            // system setting, so a group value can be compared against it.
            float needleToBaseOffset = DEFAULT_NEEDLE_TO_BASE_OFFSET;
            if (this.CurrentRack.RackClass.NeedleToBaseOffset > -1)
            {
                needleToBaseOffset = this.CurrentRack.RackClass.NeedleToBaseOffset;
            }

            return needleToBaseOffset;
        }

        /// <summary>
        /// Returns caption depending on rack type
        /// </summary>
        public string GetNeedleBaseOffsetText()
        {
            string needleToBaseOffsetText = "Needle to Base Offset";
            if (IsType("STIRRER"))
            {
                needleToBaseOffsetText = "Solids Height";
            }
            return needleToBaseOffsetText;
        }

        public daltaRa.Common.ToolData.EnumToolType PrevUsedToolType
        {
            get { return this.m_prevUsedToolType; }
            set
            {
                this.OnPropertyChanging("PrevUsedToolType");
                this.m_prevUsedToolType = value;
                // The new tool type is also pushed to every global rack from StartRack to EndRack,
                // so those indices must exist in DeckData.gWFRacks.
                for (int j = this.StartRack; j <= this.EndRack; j++)
                {
                    daltaRa.Database.DeckData.gWFRacks[j].PrevUsedToolType = value;
                }
                this.RaisePropertyChanged("PrevUsedToolType");
            }
        }

        public string PrevUsedToolClass
        {
            get { return this.m_prevUsedToolClass; }
            set
            {
                this.OnPropertyChanging("PrevUsedToolClass");
                this.m_prevUsedToolClass = value;
                for (int j = this.StartRack; j <= this.EndRack; j++)
                {
                    daltaRa.Database.DeckData.gWFRacks[j].PrevUsedToolClass = value;
                }
                this.RaisePropertyChanged("PrevUsedToolClass");
            }
        }

        public bool BarCodesRecorded
        {
            get { return this.m_BarcodesRecorded; }
            set { this.m_BarcodesRecorded = value; }
        }

        /// <summary>
        /// Record the Barcode at the Start of the Group (based on Filter) before beginning to dispense samples in a task g58
        /// </summary>
        public bool RecordBarCodes
        {
            get { return this.m_recordBarCodes; }
            set { this.m_recordBarCodes = value; }
        }

        public float TubeHeightCorrection
        {
            // A negative setting means not set and gives no correction.
            get { return TubeHeightCorrectionSetting < 0 ? 0.0f : TubeHeightCorrectionSetting; }
        }

        /// <summary>
        /// Option to Not redock objects if they are not capped in
        /// </summary>
        public daltaRa.Common.EnumCapped ObjCapped
        {
            get
            {
                // Any capped value whose name contains YES is reported as plain Yes; other values
                // pass through unchanged.
                if (raw_objCapped.ToString().ToUpper().Contains("YES"))
                {
                    return daltaRa.Common.EnumCapped.Yes;
                }
                else
                {
                    return raw_objCapped;
                }
            }
            set
            {
                // Setting this changes both the initial and the current value, so a later reset to
                // the initial value returns to this one.
                init_ObjCapped = value;
                raw_objCapped = value;
            }
        }

        /// <summary>
        /// Option to see the objects counted for/from assgined volume validation
        /// </summary>
        public daltaRa.Common.EnumEnableVolumeValidation EnableVolumeValidaion
        {
            get
            {
                // Same rule as ObjCapped: any value whose name contains YES reads as plain Yes.
                if (raw_EnableVolumeValidation.ToString().ToUpper().Contains("YES"))
                {
                    return daltaRa.Common.EnumEnableVolumeValidation.Yes;
                }
                else
                {
                    return raw_EnableVolumeValidation;
                }
            }
            set
            {
                init_EnableVolumeValidation = value;
                raw_EnableVolumeValidation = value;
            }
        }

        /// <summary>
        /// Inclusive count, e.g. racks 2 to 4 give 3.
        /// </summary>
        public int TotalRacks { get { return ((EndRack - StartRack) + 1); } }
        public float TotalVol
        {
            get
            {
                float vol = 0;
                // Sums only the first ValidationCount objects, so objects past the validation
                // count add no volume.
                for (int i = 0; i < ValidationCount; i++)
                {
                    vol += DeckObjects[i].InTubeVolume;
                }
                return vol;
            }
        }

        /// <summary>
        /// Gets or sets the current deck obj.
        /// </summary>
        public wfObj CurrentDeckObj
        {
            get
            {
                // Before the group has started (index -1) the first object is returned, so the
                // collection must not be empty.
                int indx = (this.CurrentObjIndex >= 0 ? this.CurrentObjIndex : 0);
                return this.DeckObjects[indx];
            }
        }

        public wfObjGroup DeckObjects { get { return this.m_DeckObjects; } }

        /// <summary>
        /// The objects that are getting validated currently
        /// </summary>
        public int ValidationCount
        {
            get { return this.m_ValidationCount; }
            set { m_ValidationCount = value; }
        }
        /// <summary>
        /// RackClassID on each deck group
        /// </summary>
        public string RackClassID
        {
            get
            {
                // An unset class ID falls back to the current rack's class ID, but is not stored.
                if (this.m_rackClassID == string.Empty && this.CurrentRack != null)
                    return CurrentRack.ClassID;
                return this.m_rackClassID;
            }
            set { this.m_rackClassID = value; }
        }

        /// <summary>
        /// Gets or sets the list of racks associated with this group.
        /// </summary>
        public List<wfRack> Racks
        {
            get { return this.m_racks; }
            set { this.m_racks = value; }
        }

        public bool TubeExists { get { return m_tubeExists; } set { this.m_tubeExists = value; } }

        #endregion PROPERTIES
        #region METHODS - OWN
        #region METHODS - OWN - PUBLIC
        /// <summary>
        /// Sets the list of racks associated with this group given a list of wfRacks.
        /// This is a convenience method for referencing the racks associated with the group in various methods.
        /// </summary>
        /// <param name="racks"></param>
        public void SetRacks(wfRacks racks)
        {
            // A null or empty rack list leaves the existing racks unchanged.
            if (racks == null || racks.Count == 0) { return; }
            if (this.m_racks.Count != 0) { this.m_racks.Clear(); }
            for (int j = this.StartRack; j <= this.EndRack; j++)
            {
                // The test is on StartRack, not j, so a group starting above 22 adds no racks at
                // all.
                if (this.StartRack <= 22) // accessories are handled separately
                {
                    if (racks[j] != null)
                    {
                        this.m_racks.Add(racks[j]);
                    }
                }
            }
        }

        public bool HasObjectsToProcess(int startCount, daltaRa.Common.EnumCapped objCapped)
        {
            if (startCount < 0) { startCount = 0; }

            for (int j = startCount; j < this.ValidationCount; j++)
            {
                if (this.GroupPrevUsed) // TEST
                {
                    if (this.DeckObjects[j].ObjUsed != daltaRa.Common.DeckGroups.EnumObjUsed.NA)
                    {
                        return true;
                    }
                }
                else
                {
                    if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Yes ||
                        objCapped == daltaRa.Common.EnumCapped.No ||
                        objCapped == daltaRa.Common.EnumCapped.Skip)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        public int GetLastDeckObject()
        {
            // Scans backward so the highest index not marked No wins; an empty collection returns
            // -1.
            for (int j = this.DeckObjects.Count - 1; j > -1; j--)
            {
                if (this.DeckObjects[j].ObjFound != wfObj.EnumObjFound.No)
                {
                    return j;
                }
            }
            return this.DeckObjects.Count - 1;
        }

        /// <summary>
        /// Boolean that indicates whether we are at the last tube or not.
        /// </summary>
        /// <param name="pos">pos: If pos == daltaRa.Common.DeckGroups.ObjPos.End, then returns true if the index is pointing to the last DeckObject on the last rack.  Otherwise it returns false (normal case).</param>
        /// <returns>true if we are at the last deckObject, and false if we not.</returns>
        public bool IsAt(daltaRa.Common.DeckGroups.ObjPos pos = daltaRa.Common.DeckGroups.ObjPos.End, bool useValidationCount = true, int index = -1)
        {
            if (index == -1) { index = this.CurrentObjIndex; }

            // The last object is the highest index whose found state is not No; if all are No it
            // is the last index of the collection.
            int lastObjIndex = GetLastDeckObject();

            if (pos == daltaRa.Common.DeckGroups.ObjPos.End && index == lastObjIndex)
            {
                return true;
            }
            else if (pos == daltaRa.Common.DeckGroups.ObjPos.PastEnd && index > lastObjIndex)
            {
                // special case - points to an object past the actual number of found items due to the fact that we are doing a group that must be
                // capped, but the use sets "don't check caps".  If we want to properly check the found objects we need to use the Validation count
                // objects - they will indicate that we should not process objects past the last validation count object.
                return true;
            }
            else if (useValidationCount)
            {
                // Both counters start at -1 so that after counting object 0 they read 0, matching
                // a 0-based index.
                int sequenceCount = -1;
                int nonSkippedObjCount = -1;
                for (int j = 0; j < this.DeckObjects.Count; j++)
                {
                    // Only objects up to and including index are counted.
                    if (j > index) { break; }
                    sequenceCount++;
                    if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Yes)
                    {
                        nonSkippedObjCount++;
                    }
                    else if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Unknown)
                    {
                        // Counting stops at the first Unknown object, so the counts reflect only
                        // the leading run of objects whose found state is known.
                        break;
                    }
                }
                if (pos == daltaRa.Common.DeckGroups.ObjPos.End)
                {
                    if (sequenceCount == lastObjIndex)
                    {
                        return true;
                    }
                    else if (nonSkippedObjCount == this.ValidationCount - 1)
                    {
                        return true;
                    }
                    return false;
                }
                else if (pos == daltaRa.Common.DeckGroups.ObjPos.PastEnd)
                {
                    if (sequenceCount > lastObjIndex)
                    {
                        return true;
                    }
                    else if (nonSkippedObjCount > this.ValidationCount - 1)
                    {
                        return true;
                    }
                    return false;
                }
            }
            else
            {
                // Without validation counting, the index is at the end only when no object after
                // it up to the last one is found or unknown; the final return true covers that
                // case.
                for (int j = index + 1; j <= lastObjIndex; j++)
                {
                    if (this.DeckObjects[j].ObjFound != wfObj.EnumObjFound.No)
                    {
                        return false;
                    }
                }
            }

            // Reached when no test above returned, including the case where useValidationCount is
            // false and no later object is found or unknown.
            return true;
        }

        /// <summary>
        ///  Boolean that indicates whether we are at the last tube or not.
        /// </summary>
        /// <param name="useValidationCount">useValidationCount: If true, then use counting skipped or notfound tubes to determine if we are at the end of the wfObjGroup.  If false, then use the numeric index.</param>
        /// <param name="index"></param>
        /// <returns></returns>
        public bool IsAtEndObj(bool useValidationCount = true, int index = -1)
        {
            if (index == -1) { index = this.CurrentObjIndex; }
            return this.IsAt(daltaRa.Common.DeckGroups.ObjPos.End, useValidationCount, index);
        }

        /// <summary>
        ///  Boolean that indicates whether the index is past the last tube or not.
        /// </summary>
        /// <param name="useValidationCount">useValidationCount: If true, then use counting skipped or notfound tubes to determine if we are at the end of the wfObjGroup.  If false, then use the numeric index.</param>
        /// <param name="index"></param>
        /// <returns></returns>
        public bool IsPastEndObj(bool useValidationCount = true, int index = -1)
        {
            if (index == -1) { index = this.CurrentObjIndex; }
            return this.IsAt(daltaRa.Common.DeckGroups.ObjPos.PastEnd, useValidationCount, index);
        }
        public bool IsPastEndObjTest(int Index)
        {
            return this.IsAt(daltaRa.Common.DeckGroups.ObjPos.PastEnd, true, Index);
        }

        /// <summary>
        /// Method that returns the number of tubes in the group.
        /// </summary>
        public int ObjectCount
        {
            get
            {
                return this.DeckObjects.Count;
            }
        }
        /// <summary>
        /// The number of objects in the group that are actually "in" the group.
        /// </summary>
        /// <param name="withReset">If true, the found objects are counted again from the front of the group; otherwise the last count is returned.</param>
        /// <param name="countTo"></param>
        /// <returns>Returns the number of found objects from the front up to countTo</returns>
        public int FoundObjects(int countTo = -1, bool withReset = false)
        {
            // Without withReset the last stored count is returned and countTo is ignored.
            if (!withReset) { return this.m_foundObjects; }

            // countTo is clamped to the last index, so -1 or too large counts the whole
            // collection.
            if (countTo == -1 || countTo > this.DeckObjects.Count - 1) { countTo = this.DeckObjects.Count - 1; }
            this.m_foundObjects = 0;
            for (int j = 0; j <= countTo; j++)
            {
                if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Yes)
                {
                    this.m_foundObjects++;
                }
            }
            return this.m_foundObjects;
        }

        public void ObjDispensedInTask(int tubeIndex, bool dispensed = false)
        {
            // Objects marked not found are ignored; found or unknown ones update the highest used
            // index even when not dispensed.
            if (this.DeckObjects[tubeIndex].ObjFound != wfObj.EnumObjFound.No)
            {
                if (dispensed)
                {
                    this.DeckObjects[tubeIndex].ObjDispensed = true;
                }
                if (tubeIndex > this.max_ObjectUsedInTask)
                {
                    this.max_ObjectUsedInTask = tubeIndex;
                }
            }
        }

        /// <summary>
        /// Determines the total nubmer of tubes used in a task.
        /// </summary>
        /// <param name="uptoIndex"></param>
        /// <returns></returns>
        public int TotalObjUsedInTask(int uptoIndex = -1)
        {
            if (uptoIndex == -1) { uptoIndex = this.CurrentObjIndex; }
            m_TotalObjUsedInTask = 0;
            // The count is inclusive of uptoIndex; the empty catch makes an index beyond the
            // collection add nothing instead of throwing.
            for (int j = 0; j <= uptoIndex; j++)
            {
                try
                {
                    if (this.DeckObjects[j].ObjDispensed)
                    {
                        this.m_TotalObjUsedInTask++;
                    }
                }
                catch { }
            }
            return this.m_TotalObjUsedInTask;
        }

        /// <summary>
        ///  Method to return the index of the next deckgroup object to process.
        /// </summary>
        /// <param name="UpdateIndex"></param>
        /// <returns></returns>
        public int NextDeckObj(bool UpdateIndex = true)
        {
            // Walks forward from the current index and returns -1 as soon as the candidate is past
            // the end, so the caller never gets an index beyond the validated objects.
            int tmp = this.m_currentObjIndex;
            do
            {
                tmp++;
                if (this.IsPastEndObjTest(tmp)) { return -1; }
            } while (!daltaRa.Common.AppGlobals.validateVolumes && (this.m_DeckObjects[tmp].ObjFound != wfObj.EnumObjFound.Yes && this.m_DeckObjects[tmp].ObjFound != wfObj.EnumObjFound.Unknown));
            // With UpdateIndex false the next index is only peeked; the group's current index is
            // left unchanged.
            if (UpdateIndex)
            {
                this.m_currentObjIndex = tmp;
            }
            return tmp;
        }

        public int GetNextObjIndex(bool forcedSet = false, int index = -1)
        {
            if (index == -1) { index = this.m_currentObjIndex; }
            if (this.AllowSetNextObject || forcedSet)
            {
                // The end check is made on index + 1 before incrementing, so a group already at
                // its last object returns -1 and the index is not advanced.
                if (this.IsPastEndObj(true, index + 1)) { return -1; }
                index++;	// Bring back to (0-based counter) c#
            }
            // An index of -1 means nothing has been processed yet; it is reported as 0 so the
            // caller starts on the first object.
            if (index == -1) { index = 0; }
            return index;
        }

        public int SetNextObjIndex(bool forcedSet = false)
        {
            if (this.AllowSetNextObject || forcedSet)
            {
                // Same rule as GetNextObjIndex, but this one moves m_currentObjIndex; when past
                // the end it returns -1 and leaves the current index where it was.
                if (this.IsPastEndObj(true, this.m_currentObjIndex + 1)) { return -1; }
                this.m_currentObjIndex++;	// Bring back to (0-based counter) c#
            }
            // When advancing is not allowed and the group has not started (-1), the index is
            // pulled to 0 so the returned value is always a usable object index.
            if (this.m_currentObjIndex == -1) { this.m_currentObjIndex = 0; }
            return this.m_currentObjIndex;
        }

        public int NextObjToProcess()
        {
            if (this.AllowSetNextObject)
            {
                // This only predicts the next index; unlike SetNextObjIndex it does no end check,
                // so it can return one past the last object.
                return this.m_currentObjIndex + 1;
            }
            return this.m_currentObjIndex;
        }

        /// <summary>
        /// Method to set the index of the group back to it's default start position.
        /// </summary>
        public void ResetPosToDefaultStart()
        {
            this.m_currentObjIndex = -1;
        }

        /// <summary>
        /// Method to set the index of the group to the first tube/port/filter/etc that will be processed.
        /// </summary>
        public void ResetPosToFoundStart()
        {
            // Stays -1 when no object is found.
            this.m_currentObjIndex = -1;
            for (int j = 0; j < this.DeckObjects.Count; j++)
            {
                if (this.DeckObjects[j].ObjFound == wfObj.EnumObjFound.Yes)
                {
                    this.m_currentObjIndex = j;
                    return;
                }
            }
        }

        /// <summary>
        /// Each of these properties point to assigned variables in the TubeType that may be selected on this assigment
        /// </summary>
        public float TubeDeadVolume
        {
            get { return this.m_tubeDeadVolume; }
            set { this.m_tubeDeadVolume = value; }
        }

        /// <summary>
        /// Each of these properties point to assigned variables in the TubeType that may be selected on this assigment
        /// </summary>
        public float MinTubeDeadVolume
        {
            get { return this.m_minTubeDeadVolume; }
            set { this.m_minTubeDeadVolume = value; }
        }

        /// <summary>
        /// Method to reset all the found objects within the group back to their default values.
        /// </summary>
        public void ResetDeckObjects()
        {
            for (int j = 0; j < this.DeckObjects.Count; j++)
            {
                if (this.DeckObjects[j] != null)
                {
                    this.DeckObjects[j].InTubeVolume = this.DeckObjects[j].SetTubeVolume;
                    // Found state goes back to Unknown, not Yes, so every position must be
                    // detected again before counting as found.
                    this.DeckObjects[j].ObjFound = wfObj.EnumObjFound.Unknown;
                    this.DeckObjects[j].CartridgeNeedleTouchedOff = -1;
                    this.DeckObjects[j].ObjUsed = daltaRa.Common.DeckGroups.EnumObjUsed.No;
                    // Objects start as discarded (Yes) after a reset.
                    this.DeckObjects[j].ObjDiscarded = daltaRa.Common.DeckGroups.EnumObjDiscarded.Yes;
                    this.DeckObjects[j].ObjDispensed = false;
                    this.DeckObjects[j].BarCode = string.Empty;
                    this.DeckObjects[j].SubToolStatus = daltaRa.Common.SubToolStatus.Undefined;

                    this.DeckObjects[j].ReadyforDispense = daltaRa.Database.DbEntityBase.GetDefaultDateTime();
                    this.DeckObjects[j].ReadyforAspirate = daltaRa.Database.DbEntityBase.GetDefaultDateTime();
                    this.DeckObjects[j].ReadyforAction = daltaRa.Database.DbEntityBase.GetDefaultDateTime();

                    this.DeckObjects[j].AccumulatedAspiratedVolume = 0f;
                    this.DeckObjects[j].AccumulatedDispensedVolume = 0f;

                    this.DeckObjects[j].ObjHeight = -1;
                }
            }
        }

        /// <summary>
        /// Determines the Available volume in the tube/object
        /// </summary>
        /// <param name="objIndex">obj index</param>
        /// <returns>available tube volume</returns>
        public float AvailableInTubeVolume(int objIndex = -1)
        {
            // Available volume is the tube volume minus dead volume and can be negative; with a
            // dead volume of -1 (unset) it exceeds the tube volume by 1.
            if (objIndex == -1) { objIndex = this.CurrentObjIndex; }
            if (objIndex < 0) { objIndex = 0; }
            return this.DeckObjects[objIndex].InTubeVolume - this.TubeDeadVolume;
        }

        /// <summary>
        /// Method to determine the barcode string identifier for the tube.
        /// </summary>
        /// <param name="index"></param>
        /// <param name="rackPos"></param>
        /// <returns></returns>
        public string TubeID(int index = -1, int rackPos = -1)
        {
            // Both parts are shown 1-based and zero-padded; e.g. position index 4 on rack position
            // 0 gives "01.0005" after the group type.
            if (index == -1) { index = this.CurrentPosIndex + 1; }
            if (rackPos == -1) { rackPos = this.CurrentRack.Position + 1; }
            return string.Format("{0} Tube ID {1}.{2}",
                this.GroupTypeIs.ToString(), rackPos.ToString().PadLeft(2, '0'), index.ToString().PadLeft(4, '0'));
        }

        public string RackPosRange()
        {
            if (this.StartRack == this.EndRack)
            {
                // Racks are shown 1-based, e.g. racks 0 to 2 show as "1-3".
                return string.Format("{0}",
                    (this.StartRack + 1));	// for display
            }
            else
            {
                return string.Format("{0}-{1}",
                    (this.StartRack + 1), (this.EndRack + 1));	// for display
            }
        }

        #endregion METHODS - OWN - PUBLIC
        #region METHODS - OWN - PRIVATE
        #endregion METHODS - OWN - PRIVATE
        #region METHODS - OWN - PRIVATE - COMMON

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The object group is cleared before it is disposed and set to null, so later use
                // of DeckObjects returns null.
                if (this.m_DeckObjects != null)
                {
                    this.m_DeckObjects.Clear();
                    this.m_DeckObjects.Dispose();
                    this.m_DeckObjects = null;
                }

                if (this.m_racks != null)
                {
                    this.m_racks.Clear();
                    this.m_racks = null;
                }
            }
        }

        /// <summary>
        /// Adds a tube object to the end of the collection
        /// </summary>
        public void Create(float vol = 10000.0f)
        {
            // Nothing is created without a rack class and both positions set.
            if (this.RackClassID == string.Empty || this.StartPos == -1 || this.EndPos == -1) { return; }
            wfObj obj = null;
            int j = -1;
            daltaRa.Database.DbRackClass rc = daltaRa.Data.SysData.UofW.RackClasses.GetSingle(this.RackClassID);

            for (int i = this.StartPos; i <= this.EndPos; i++)
            {
                // ObjIndex counts from 0 within the group, while rc.Objects is read at the rack
                // position i, so EndPos must be within the rack class objects.
                j++;
                obj = new wfObj();

                obj.ObjFound = wfObj.EnumObjFound.Yes;
                obj.ObjIndex = j;
                // Every object gets the group's StartPos as its position, not its own rack
                // position.
                obj.ObjPos = this.StartPos;
                obj.SetTubeVolume = vol;
                obj.Obj_X = rc.Objects[i].X;
                obj.Obj_Y = rc.Objects[i].Y;
                DeckObjects.Add(obj);
                obj = null;
            }
        }

        public void Load(XmlElement element, daltaRa.Common.wfLoadOptions options)
        {
            this.m_groupIndex = T4XmlTextReader.GetInt(element, "GroupNo");
            this.m_taskGroupName = T4XmlTextReader.GetString(element, "Name");
            this.m_groupObjType = T4XmlTextReader.GetString(element, "ObjType");// used to determine the associated RackClass.  We need to rethink this, because now we can have Groups that can indicate to dispense from tubes or from filters possibility from the same RackClass.
            this.m_startPos = T4XmlTextReader.GetInt(element, "StartPos");
            this.m_endPos = T4XmlTextReader.GetInt(element, "EndPos");
            this.m_startRack = T4XmlTextReader.GetInt(element, "StartRack");
            this.m_endRack = T4XmlTextReader.GetInt(element, "EndRack");
            this.m_recordBarCodes = T4XmlTextReader.GetBoolean(element, "RecordBarcodes", false);
            // Missing attributes default to capped Yes and validation Yes; both initial copies are
            // set from what was read.
            this.raw_objCapped = (daltaRa.Common.EnumCapped)T4XmlTextReader.GetEnum(element, "ObjCapped", daltaRa.Common.EnumCapped.Yes);
            this.init_ObjCapped = this.raw_objCapped;
            this.raw_EnableVolumeValidation = (daltaRa.Common.EnumEnableVolumeValidation)T4XmlTextReader.GetEnum(element, "EnableVolumeValidation", daltaRa.Common.EnumEnableVolumeValidation.Yes);
            this.init_EnableVolumeValidation = this.raw_EnableVolumeValidation;
            // ObjCount defaults to -1 when missing, and that value is passed on to CreateObj.
            this.m_objCount = T4XmlTextReader.GetInt(element, "ObjCount", -1);
            this.m_description = T4XmlTextReader.GetString(element, "Description", string.Empty);
            this.m_name = T4XmlTextReader.GetString(element, "Name", string.Empty);
            this.m_needleToBaseOffset = T4XmlTextReader.GetSingle(element, "NeedleToBaseOffset", -1);

            // The object length or cartridge type is read only in the matching entry mode; Save
            // writes them under the same conditions, so the mode must match when loading a saved
            // file.
            if (daltaRa.Common.AppGlobals.useManualFilterEntry)
            {
                this.m_DeckObjects.CreateObj(this.m_objCount, T4XmlTextReader.GetSingle(element, "ObjLength", -1));
                this.m_DeckObjects.Load(element, options);
            }
            else if (daltaRa.Common.AppGlobals.UseManualSPECartridgeEntry)
            {
                this.m_DeckObjects.CreateObj(this.m_objCount, T4XmlTextReader.GetSingle(element, "ObjLength", -1), T4XmlTextReader.GetInt(element, "CartridgeType", -1));
                this.m_DeckObjects.Load(element, options);
            }
            else
            {
                this.m_DeckObjects.CreateObj(this.m_objCount);
                this.m_DeckObjects.Load(element, options);
            }
        }
        public void Save(T4XmlTextWriter bw)
        {
            bw.Write("GroupNo", this.m_groupIndex);
            bw.Write("ObjType", this.m_groupObjType);
            bw.Write("StartPos", this.m_startPos);
            bw.Write("EndPos", this.m_endPos);
            bw.Write("StartRack", this.m_startRack);
            bw.Write("EndRack", this.m_endRack);
            bw.Write("RecordBarcodes", this.m_recordBarCodes);
            // The raw value is saved, not the ObjCapped getter, so values whose name contains YES
            // are kept as they are.
            bw.Write("ObjCapped", this.raw_objCapped);
            // The count written is the actual number of objects, not the value read at load.
            bw.Write("ObjCount", this.ObjectCount);
            bw.Write("Description", this.m_description);
            bw.Write("Name", this.m_name);
            bw.Write("NeedleToBaseOffset", this.m_needleToBaseOffset);
            bw.Write("EnableVolumeValidation", this.raw_EnableVolumeValidation);

            if (daltaRa.Common.AppGlobals.useManualFilterEntry)
            {
                // Only the first object's length is saved, and all objects get it back on load;
                // this needs at least one object.
                bw.Write("ObjLength", this.m_DeckObjects[0].ObjLength.ToString("0.00"));
            }
            else if (daltaRa.Common.AppGlobals.UseManualSPECartridgeEntry)
            {
                bw.Write("CartridgeType", this.m_DeckObjects[0].CartridgeTypeId);
            }

            this.m_DeckObjects.Save(bw);
        }
        public override string ToString()
        {
            return string.Format("Name={0}, GroupIndex={4}, StartPos={1}, EndPos={2}, CurrentIndex={3}",
            this.m_name, this.m_startPos, this.m_endPos, this.m_currentObjIndex, this.m_groupIndex);
        }

        public string ToShortString()
        {
            if (this.Name == string.Empty)
            {
                return string.Format("{0}:{1}:{2}:{3}:{4}",
                            this.StrGroupIndex, this.GroupIndex, CurrentRack.ClassID, this.StartPos, CurrentRack.Position);
            }
            else
            {
                // Colons in the name are replaced by the full-width colon so the colon-separated
                // fields stay at five; this also changes the stored Name.
                if (this.Name.Contains(":")) { this.Name = this.Name.Replace(":", "："); }
                return string.Format("{0}:{1}:{2}:{3}:{4}",
                            this.Name, this.GroupIndex, CurrentRack.ClassID, this.StartPos, CurrentRack.Position);
            }
        }

        /// <summary>
        /// Method to determine the maximum we want to fill a tube in a task.
        /// </summary>
        /// <param name="percent"></param>
        /// <returns>percentage tube fill value</returns>
        public float MaxFillVolume(float percent = -1)
        {
            if (percent == -1)
            {
                percent = daltaRa.Data.SysData.UofW.Settings.GetSingle("DefaultPercentTubeFill").SingleValue;
            }
            // Tubes of 2500 or less, and percentages of 100 or more, always use the full volume.
            if (CurrentRack.MaxTubeVolume <= 2500.0f || percent >= 100.0f)
            {
                return CurrentRack.MaxTubeVolume;
            }
            else if (percent >= 0.0f)
            {
                // Values up to 1 are read as fractions and larger ones as percentages, e.g. 0.8
                // and 80 both give 80% of a 5000 volume, 4000; exactly 1 means 100%.
                if (percent <= 1.0f)
                {
                    return CurrentRack.MaxTubeVolume * (percent);
                }
                else
                {
                    return CurrentRack.MaxTubeVolume * (percent / 100.0f);
                }
            }
            else
            {
                // Only a negative percentage reaches this exception.
                throw new System.Exception("The tube maximum fill volume percentage is not valid. Please check its default value.");
            }
        }

        public daltaRa.Common.TaskData.GroupListData TargetCapacityData
        {
            get { return this.m_targetCapacityData; }
            set { this.m_targetCapacityData = value; }
        }
        #endregion METHODS - OWN - PRIVATE - COMMON

        public wfDeckGroup Clone()
        {
            wfDeckGroup deckGrp = new wfDeckGroup();
            deckGrp.StartRack = this.StartRack;
            deckGrp.StartPos = this.StartPos;
            deckGrp.EndRack = this.EndRack;
            deckGrp.EndPos = this.EndPos;
            // Racks, TargetCapacityData and GroupTypesAre are assigned by reference, so the copy
            // shares those lists with this group.
            deckGrp.Racks = this.Racks;
            deckGrp.GroupStartRack = this.GroupStartRack;
            deckGrp.GroupStartPos = this.GroupStartPos;
            deckGrp.GroupEndRack = this.GroupEndRack;
            deckGrp.GroupEndPos = this.GroupEndPos;
            deckGrp.Color = this.Color;
            deckGrp.GroupIndex = this.GroupIndex;
            deckGrp.TaskGroupName = this.TaskGroupName;
            deckGrp.RecordBarCodes = this.RecordBarCodes;
            deckGrp.ObjCapped = this.ObjCapped;
            deckGrp.EnableVolumeValidaion = this.EnableVolumeValidaion;
            deckGrp.Name = this.Name;
            deckGrp.IsUsed = this.IsUsed;
            deckGrp.TargetCapacityData = this.TargetCapacityData;
            deckGrp.GroupObjType = this.GroupObjType;
            deckGrp.GroupTypesAre = this.GroupTypesAre;
            deckGrp.NeedleToBaseOffset = this.NeedleToBaseOffset;
            // The copy keeps only volumes, index and, depending on the entry mode, length or
            // cartridge type; found, used and dispensed state start at the new object's defaults.
            for (int j = 0; j < this.DeckObjects.Count; j++)
            {
                deckGrp.DeckObjects.Add(new wfObj());
                if (this.DeckObjects[j] != null)
                {
                    deckGrp.DeckObjects[j].SetTubeVolume = this.DeckObjects[j].SetTubeVolume;
                    deckGrp.DeckObjects[j].InTubeVolume = this.DeckObjects[j].InTubeVolume;
                    if (daltaRa.Common.AppGlobals.useManualFilterEntry)
                    {
                        deckGrp.DeckObjects[j].ObjLength = this.DeckObjects[j].ObjLength;	// will be calculated eventually.
                    }
                    else if (daltaRa.Common.AppGlobals.UseManualSPECartridgeEntry)
                    {
                        deckGrp.DeckObjects[j].CartridgeTypeId = this.DeckObjects[j].CartridgeTypeId;
                    }
                    deckGrp.DeckObjects[j].ObjIndex = j;
                }
                else
                {
                    // A null object throws after the earlier objects were already added, so the
                    // partial copy is dropped.
                    throw new Exception(string.Format("The selected Group {0} {1} contains one or more invalid deck objects (tubes, ports, filters or cartridges).", this.Name, this.GroupIndex) +
                        "\r\nThis could have been caused by a Rack update. Please delete and re-create this Group.");
                }
            }
            return deckGrp;
        }
        #endregion METHODS - OWN              
        #endregion METHODS
    }
}
