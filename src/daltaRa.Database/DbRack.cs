/*
 * Maps one row of the Racks table to a rack placed on the deck, and adds rack geometry,
 * tube-height scanning state and type checks on top of its rack class. Persisted columns raise
 * change notifications around each write, while the runtime-only properties are plain fields and
 * most of them are excluded from JSON. Most derived values and type checks delegate to the
 * associated DbRackClass, which LINQ to SQL resolves through ClassID. Setting RackClass rebuilds
 * the rack's own cloned object list, and the static Create factory sets the class before the
 * columns that depend on it.
 */
using System;
using System.Collections.Generic;
using System.Data.Linq;
using System.Data.Linq.Mapping;
using System.Linq;

using daltaRa.Common;
using Newtonsoft.Json;
using TelroLix.Core;
using static daltaRa.Database.UofW;



namespace daltaRa.Database {
	/// <summary>
	/// Holds settings for the application
	/// </summary>
	[Table(Name = "Racks")]
	public class DbRack: DbEntityBase {
		public const string PK_RACK_ID = "RackID";
		public bool Changed;
		string m_rackID;
		string m_ClassID = "0000";
		/// <summary>
		/// Stays -1 until Create assigns a row index, which also forms the second half of RackID.
		/// </summary>
		int m_index = -1;
		/// <summary>
		/// Starts at -1, which the ObjHeight getter returns unchanged because only an exact 0 is
		/// replaced by the default height.
		/// </summary>
		float m_objHeight = -1;
		float m_defaultObjHeight;
		float m_validationObjectHeight;
		float m_maxTubeVolume;
		float m_rackTopAboveTubeValue = -1;
		/// <summary>
		/// Sentinel for "no scan position recorded yet". It is larger than any real position, so
		/// the first real value passed to SetTubesToScanForHeight always replaces it.
		/// </summary>
		public int DefaultTubeScanPos = 100000;
		public List<daltaRa.Common.DeckInfo.GroupIndexes> DeckGroupIndex = new List<daltaRa.Common.DeckInfo.GroupIndexes>();
		bool _TubeTypeSelected = false;
		bool m_isInstalled;
		string m_installedSubTool = "";
		int m_position = -1;
		bool m_isUsedByWorkflow;
		/// <summary>
		/// Indexed by segment, holding the lowest tube position to scan for height in that segment
		/// or DefaultTubeScanPos. GroupsToScanForHeight is kept in step at the same indexes.
		/// </summary>
		public List<int> TubesToScanForHeight = new List<int>();
		public List<int> GroupsToScanForHeight = new List<int>();
		
		/// <summary>
		/// Constructor
		/// </summary>
		public DbRack() {
		}

		[Column(IsPrimaryKey = true, IsDbGenerated = false, CanBeNull = false, DbType = "nvarchar(50)")]
		public string RackID {
			get {
				return m_rackID;
			}
			set {
				OnPropertyChanging(PK_RACK_ID);
				m_rackID = value;
				RaisePropertyChanged(PK_RACK_ID);
			}
		}

		[Column(Name = "ClassID", DbType = "nvarchar(50)")]
		public string ClassID {
			get {
				return m_ClassID;
			}
			set {
				OnPropertyChanging("ClassID");
				m_ClassID = value;
				RaisePropertyChanged("ClassID");
			}
		}

		[Column]
		public int Index {
			get {
				return m_index;
			}
			set {
				OnPropertyChanging("Index");
				m_index = value;
				RaisePropertyChanged("Index");
			}
		}

		[Column]
		public float ObjHeight {
			get {
				// A stored height of 0 is replaced by the default height and written back to the
				// field without change notification, so later reads see the default.
				if (m_objHeight == 0)
                {
					m_objHeight = m_defaultObjHeight;
				}
				return m_objHeight;
			}
			set {
				OnPropertyChanging("ObjHeight");
				m_objHeight = value;
				RaisePropertyChanged("ObjHeight");
			}
		}

		public float DefaultObjectHeight {
			get {
				return m_defaultObjHeight;
			}
			set {
				OnPropertyChanging("DefaultObjectHeight");
				m_defaultObjHeight = value;
				RaisePropertyChanged("DefaultObjectHeight");
			}
		}

        [JsonIgnore]
        public string TubeType {
			get {
				return RackClass.GetTubeTypeByVolumeAndHeight(MaxTubeVolume, DefaultObjectHeight);
			}
		}

        [JsonIgnore]
        public float TubeOffsetZ {
			get {
				return RackClass.GetOffsetZByHeight(DefaultObjectHeight);
			}
		}
        public float RackTopAboveTubeValue {
			// Returns 3.85 only for class "0264" while the field still holds -1. Other classes
			// yield 0 while the field holds -1; otherwise the stored value is returned.
			get {
				if (m_rackTopAboveTubeValue == -1 && m_ClassID == "0264")
					return 3.85f;
                else
				return m_rackTopAboveTubeValue == -1 ? 0 : m_rackTopAboveTubeValue;
			}
			set {
				OnPropertyChanging("RackTopAboveTubeValue");
				m_rackTopAboveTubeValue = value;
				RaisePropertyChanged("RackTopAboveTubeValue");
			}
		}

		[JsonIgnore]
		public float ValidationObjectHeight {
			get {
				return m_validationObjectHeight;
			}
			set {
				OnPropertyChanging("ValidationObjectHeight");
				m_validationObjectHeight = value;
				RaisePropertyChanged("ValidationObjectHeight");
			}
		}

		[JsonIgnore]
		public float MaxTubeVolume {
			get {
				// Any value of 0 or below falls back to the class minimum, so callers never see a
				// non-positive volume while a class is set.
				if (m_maxTubeVolume > 0)
					return m_maxTubeVolume;
				else
					return RackClass.MinVolume;
			}
			set {
				m_maxTubeVolume = (float)value;
			}
		}

        [JsonIgnore]
        public bool IsTubeTypeSelected {
			get {
				return _TubeTypeSelected;
			}
			set {
				_TubeTypeSelected = value;
			}
		}

		[JsonIgnore]
		public string InstalledSubTool {
			get {
				return m_installedSubTool;
			}
			set {
				m_installedSubTool = value;
			}
		}
		
		[Column]
		public bool IsInstalled {
			get {
				return m_isInstalled;
			}
			set {
				OnPropertyChanging("IsInstalled");
				m_isInstalled = value;
				RaisePropertyChanged("IsInstalled");
			}
		}

		[Column]
		public int Position {
			get {
				return m_position;
			}
			set {
				OnPropertyChanging("Position");
				m_position = value;
				RaisePropertyChanged("Position");
			}
		}
	
		[Column]
		public bool IsUsedByWorkflow {
			get {
				return m_isUsedByWorkflow;
			}
			set {
				OnPropertyChanging("IsUsedByWorkflow");
				m_isUsedByWorkflow = value;
				RaisePropertyChanged("IsUsedByWorkflow");
			}
		}

        [JsonIgnore]
        public List<DbObject> Objects {
			get {
				// An empty list as well as a null one triggers a rebuild, so the object list is
				// reloaded on each read until LoadObjects yields at least one object.
				if (m_objects == null || m_objects.Count == 0)
					LoadObjects();
				return m_objects;
			}
		}
		List<DbObject> m_objects = new List<DbObject>();

		EntityRef<DbRackClass> m_rackClass;
		[Association(Storage = "m_rackClass", ThisKey = "ClassID", IsForeignKey = false, Name = "FK_RackClass_Racks")]
		public DbRackClass RackClass {
			get {
				return m_rackClass.Entity;
			}
			set {
				OnPropertyChanging("RackClass");
				m_rackClass.Entity = value;
				// The per-rack object list is rebuilt from the new class before listeners are told
				// the class changed.
				LoadObjects();
				RaisePropertyChanged("RackClass");
			}
		}
		/// <summary>
		/// Clones each class object into a list private to this rack, so later edits do not touch
		/// the class. Indexes 0 through MaxObjects inclusive are copied, giving MaxObjects + 1
		/// entries. The old list is cleared first, which also empties it for anyone still holding a
		/// reference. With no class, m_objects is left null.
		/// </summary>
		void LoadObjects() {
			if (m_objects != null) {
				m_objects.Clear();
				m_objects = null;
			}
			if (RackClass == null)
            {
                return;
            }
            List<DbObject> list = new List<DbObject>();
			for (int index = 0; (index <= RackClass.MaxObjects); ++index) {
				DbObject obj = RackClass.Objects[index].Clone();
				list.Add(obj);
			}
			if (list != null && list.Count() > 1) {
				// Sorting by ObjectID only matters when there are two or more entries.
				m_objects = list.OrderBy(c => c.ObjectID).ToList();
            }
			else
			if (list != null && list.Count() > 0) {
				m_objects = list.ToList();
			}
		}

        EnumCapped m_cappedObjects;
        [JsonIgnore]
        public EnumCapped CappedObjects { 
			get {
				return m_cappedObjects;
			}
			set {
				OnPropertyChanging("CappedObjects");
				m_cappedObjects = value;
				RaisePropertyChanged("CappedObjects");
			}
		}
       
        public bool isPortType(string targetType = "", bool updatePositions = true) {
			// An empty target matches any port type: all port names plus the DNI, DLI and single
			// port names are joined into one target.
			if (targetType == string.Empty) {
				targetType = _STR.Cat(SMPORT.GetAllPorts(), "DNI_PORT", "DLI_PORT", 
                    "SINGLE", "", "", "", "", "", "", "", "", "", "");
			}
			// Unlike IsType, passes -1 rather than Position as the rack position.
			return RackClass.IsType(targetType, -1, this, -1, updatePositions);
        }

        /// <summary>
        /// Check if the rack is specific type
        /// </summary>
        /// <param name="targetType"> target type</param>
        /// <param name="updatePositions"> update racks info or not</param>
        public bool IsType(string targetType, int objPos = -1, bool updatePositions = true) {
			return RackClass.IsType(targetType, objPos, this, Position, updatePositions);
        }

        /// <summary>
        /// Compare rack nanme to rackname in compatibility list 
        /// and task has one of the rack classes
        /// </summary>
        /// <param name="taskBaseName"></param>
        public bool IsCompatibleRack(string taskBaseName, EnumGroupType selectedGroupType)
        {
            // Only the Set Sample Volume task with a normal group type restricts racks to the
            // allowed class list, and every other task and group type accepts any rack.
            if (taskBaseName == "Set Sample Volume" &&
                selectedGroupType == EnumGroupType.TYPE_Normal)
            {
                if (SetSampleVolumeRacks.ALLOWABLE_RACKS.Contains(this.ClassID))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }

            return true;
        }


        public bool IsNotType(string targetType, int objPos = -1) {
			return RackClass.IsNotType(targetType, objPos, this, Position);
        }

		public string ObjectTypeByPosition(int pos) {
			return RackClass.ObjectTypeByPosition(Position, pos);
    }

		public bool IsMultiLayered() {
			return RackClass.MatSegments.Contains("L");
			}

		public string Description(int rackPos) {
			return RackClass.Desc(rackPos);
		}

	

        public void SetTubesToScanForHeight(int index, int value, EnumCapped capped, int groupIndex) {
			// Runs only when the list's count equals index, and then appends one sentinel entry so
			// that index becomes valid.
			for (int i = this.TubesToScanForHeight.Count; i == index; i++) {
				this.TubesToScanForHeight.Insert(i,DefaultTubeScanPos);
			}
				// A detect offset strictly between -3 and 0 overrides the supplied value with the
				// first position of the segment. Example: Capacity 96 with MatSegments "4" gives
				// segSize 24, so index 2 stores 48.
				if (this.RackClass.TubeDetectOffset < 0 && this.RackClass.TubeDetectOffset > -3) {
					int matSegs = 0;
					try {
						// "A" counts as a single segment. Any other string is parsed as a number,
						// and a failed parse is logged and falls back to 1.
						if (this.RackClass.MatSegments == "A") {
							matSegs = 1;
						} else {
							matSegs = new eVal(this.RackClass.MatSegments).ToInt16();
						}
					} catch (Exception ex) {
						SysDebug.WriteException("SetTubesToScanForHeight() Exception:\n" + ex.Message);
						matSegs = 1;
				}
					int segSize = this.RackClass.Capacity / matSegs;
					this.TubesToScanForHeight[index] = index * segSize;
				SetGroupsToScanForHeight(index, groupIndex);
				return;
				}
				// Otherwise keeps the lowest position seen for the segment, and records the group
				// only when that position moves lower.
				if (value < this.TubesToScanForHeight[index]) {
					this.TubesToScanForHeight[index] = value;
				SetGroupsToScanForHeight(index, groupIndex);
				}
			}

		public int GetTubesToScanForHeight(int index) {
			
				if (index < this.TubesToScanForHeight.Count) {
					// The sentinel and out-of-range indexes both come back as -1, so callers need
					// only check for -1.
					if (this.TubesToScanForHeight[index] == this.DefaultTubeScanPos) {
						return -1;
					}
				return this.TubesToScanForHeight[index];
				}
				else
				return -1;
			}

		public void SetGroupsToScanForHeight(int index, int groupIndex) {
			// Pads the list the same way as SetTubesToScanForHeight, with -1 marking an unset
			// group.
			for (int i = this.GroupsToScanForHeight.Count; i == index; i++) {
				this.GroupsToScanForHeight.Insert(i, -1);
			}
			this.GroupsToScanForHeight[index] = groupIndex;
		}

		public int GetGroupsToScanForHeight(int index) {
			
				if (index < this.GroupsToScanForHeight.Count) {
				return this.GroupsToScanForHeight[index];
				}
				else
				return -1;
			}
		public bool SegmentSet(int seg) {
			// A segment counts as set only when an entry exists for it and holds a real position
			// instead of the sentinel.
			if (seg > TubesToScanForHeight.Count -1) { //want to have scan 1st segment 0 even though valid value is > TubeDetectObject
				return false;
			}
			if (TubesToScanForHeight[seg] != DefaultTubeScanPos)
				return true;
			else
				return false;
		}

        [JsonIgnore]
        public bool IsAccessory {
			get {
				return RackClass.IsAccessory;
			}
		}

        [JsonIgnore]
        public bool IsInterference {
			get {
				return m_isInterference;
			}
			set {
				m_isInterference = value;
			}
		}
		bool m_isInterference = false;

        [JsonIgnore]
        public float HeightOffset {
			get {
				return m_heightOffset;
			}
			set {
				m_heightOffset = value;
			}
		}
		float m_heightOffset = 0;

        [JsonIgnore]
        public int MaxObjects { 
			get {
				// Class "0000" is what CreateNull uses for an empty slot, and it reports no
				// objects.
				if (RackClass == null || RackClass.ClassID == "0000")
					return 0;
				else
					return RackClass.MaxObjects;
			}
		}
		daltaRa.Common.Rack_Info.Rack_Data m_rack_Data = null;

        [JsonIgnore]
        public daltaRa.Common.Rack_Info.Rack_Data RackData {
			get {
				return m_rack_Data;
			}
			set {
				m_rack_Data = value;
			}
		}

		int m_clusterNo = -1;
        [JsonIgnore]
        public int ClusterNo {
			get {
				return m_clusterNo;
			}
			set {
				m_clusterNo = value;
			}
		}

		daltaRa.Common.ToolData.EnumToolType m_prevUsedToolType;
        [JsonIgnore]
        public daltaRa.Common.ToolData.EnumToolType PrevUsedToolType {
			get {
				return m_prevUsedToolType;
			}
			set {
				OnPropertyChanging("PrevUsedToolType");
				m_prevUsedToolType = value;
				RaisePropertyChanged("PrevUsedToolType");
			}
		}

		string m_prevUsedToolClass = "";
        [JsonIgnore]
        public string PrevUsedToolClass {
			get {
				return m_prevUsedToolClass;
			}
			set {
				OnPropertyChanging("PrevUsedToolClass");
				m_prevUsedToolClass = value;
				RaisePropertyChanged("PrevUsedToolClass");
			}
		}

        public override string ToString()
        {
            return $"RackClassID={this.m_ClassID}, Position={m_position}";
        }

        public DbRack Clone()
        {
            DbRack db = new DbRack();

            // The copy shares the same RackClass instance as this rack, and assigning it builds
            // the copy's own object list.
            db.RackClass = RackClass;
            db.RackClass.DefaultObjectDiameter = RackClass.DefaultObjectDiameter;
            db.RackClass.DefaultCapDiameter = RackClass.DefaultCapDiameter;
            db.RackClass.DefaultObjectHeight = RackClass.DefaultObjectHeight;
            db.RackClass.DefaultNeedleOffset = RackClass.DefaultNeedleOffset;
            db.RackClass.Description = RackClass.Description;
            db.RackClass.Icon = RackClass.Icon;
            db.RackClass.MatSpan = RackClass.MatSpan;
            db.RackClass.MatID = RackClass.MatID;
            db.RackClass.MatSegments = RackClass.MatSegments;
            db.RackClass.Name = RackClass.Name;
            db.RackClass.OffsetX = RackClass.OffsetX;
            db.RackClass.OffsetY = RackClass.OffsetY;
            db.RackClass.OffsetZ = RackClass.OffsetZ;
            db.RackClass.Type = RackClass.Type;

            db.ClusterNo = ClusterNo;
            db.Position = Position;
            db.ClassID = ClassID;
            db.IsInstalled = IsInstalled;
            db.InstalledSubTool = InstalledSubTool;
            db.DefaultObjectHeight = DefaultObjectHeight;
            db.ObjHeight = ObjHeight;
            db.MaxTubeVolume = MaxTubeVolume;
            db.HeightOffset = HeightOffset;
            db.IsUsedByWorkflow = IsUsedByWorkflow;
            db.IsTubeTypeSelected = IsTubeTypeSelected;

            // make copies of each object in the rack too!
            for (int i = 0; i <= MaxObjects; i++)
            {
                db.Objects[i] = this.Objects[i].Clone();
            }

            return db;
        }

        public static DbRack CreateNull(int index) {
			// Builds an empty slot with class "0000", position -1, height 0 and neither installed
			// nor used.
			return DbRack.Create("0000", -1, 0, false, false, index);
		}
		public static DbRack Create(string rackClassID, int position, float tubeHeight, bool isInstalled, bool isUsed, int index) {
			DbRack r = new DbRack();
			// Joins class and index, so class "0010" at index 3 gets RackID "0010-3". The key
			// stays unique as long as index is unique per class.
			r.RackID = string.Format("{0}-{1}", rackClassID, index); //the magic sauce to make unique row index
			// An unknown class leaves RackClass null and MaxTubeVolume unset, while ClassID is
			// still stored below.
			if (UofWork.RackClasses.Contains(rackClassID)) {
				r.RackClass = UofWork.RackClasses.GetSingle(rackClassID);
			r.MaxTubeVolume = r.RackClass.MinVolume;
			}
			r.Index = index;
			r.ClassID = rackClassID;
			r.Position = position;
			r.IsInstalled = isInstalled;
			// Set after the class, so a height of 0 is read back as DefaultObjectHeight by the
			// getter.
			r.ObjHeight = tubeHeight;
			r.IsUsedByWorkflow = isUsed;
			return r;
		}

		public string GetTypeDescription(bool pluralize = false) {
			string type = "tube";
		// Checks are ordered: cartridge types first, then filter, then luer tube, and the first
		// match wins. Anything else is a tube, and pluralize only appends "s".
		if (IsType(_STR.Cat("SPE RACK", "SPE_MX", "SPEED", "", "", "", "", "", "", "", "", "", "", ""), -1, true)) {
			type = "cartridge";
		}
		else
		if (IsType("FILTER", -1, true)) {
			type = "filter";
		}
		else
		if (IsType("LTUBE", -1, true)) {
			type = "luer tube";
		}
		return type + (pluralize ? "s" : "");
		}
	} // Class


} // Namespace
