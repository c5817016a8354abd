/*
 * Holds the state of one tube or other object in a rack: where it sits (indexes and X/Y), the
 * volume it should hold and the totals taken from or added to it, its barcode, its found, used and
 * discarded status, and the times it becomes ready for each action. Coordinates, barcode and most
 * volumes raise property-change notifications through the ObservableObject base, while the rest
 * are plain storage. Load and Save exchange only the barcode and the set volume with the workflow
 * XML. Save prefixes each value with the object's index, which is the form wfObjGroup.Load splits
 * apart to put values back on the right object.
 */
using System;
using daltaRa.Common;
using TelroLix.Core;
using TelroLix.Helpers;
using System.Xml;

namespace daltaRa.Sampler
{
    /// <summary>
    /// ClassObject for wfObj, properties: Volume, X & Y
    /// </summary>
    public class wfObj : TelroLix.Core.ObservableObject
    {

        #region enum

        /// <summary>
        /// Several names share one underlying value, so Found, Pass, YES and F_OK all compare equal
        /// to Yes, and Missing, Fail and NotFound equal No; ToString on such a value may show any
        /// one of its names.
        /// </summary>
        public enum EnumObjFound
        {
            Unknown = 0,
            No = 1,
            Yes = 2,
            Unset = 3,
            // Names the commands use
            NaN = Unknown,
            NotFound = No,
            Missing = No,
            Fail = No,
            Found = Yes,
            YES = Yes,
            Pass = Yes,
            F_OK = Yes,
        }
        #endregion enum

        #region fields

        /// <summary>
        /// Volume in the object. Retrieved from the Vessel
        /// </summary>
        float m_inTubeVolume;
        /// <summary>
        ///  Volume to put in the object, Value set in the Order File
        /// </summary>
        float m_setTubeVolume;

        /// <summary>
        /// Accumulated aspirated volume in the object
        /// </summary>
        float m_accumulatedAspiratedVolume;

        /// <summary>
        /// Accumulated dispensed volume in the object
        /// </summary>
        float m_accumulatedDispensedVolume;

        /// <summary>
        /// object name
        /// </summary>
        string m_sampleName = "";

        /// <summary>
        /// sample type
        /// </summary>
        string m_SampleType = "";

        /// <summary>
        /// object Index within a rack (0 ~ 2)
        /// </summary>
        int m_objIndex = -1;
        /// <summary>
        /// rack index within the deck (0 ~ 22)
        /// </summary>
        int m_rackIndex = -1;
        /// <summary>
        /// Starts at -1 like the indexes above, meaning not yet assigned.
        /// </summary>
        int m_objPos = -1;
        /// <summary>
        /// object X value
        /// </summary>
        float m_x;
        /// <summary>
        /// object Y value
        /// </summary>
        float m_y;

        /// <summary>
        /// Starts empty rather than null, because Save and wfObjGroup.Save test against
        /// string.Empty to decide whether a barcode exists.
        /// </summary>
        string m_barCode = string.Empty;

        /// <summary>
        /// Not initialised, so a new object starts at Unknown (0), not at Unset.
        /// </summary>
        EnumObjFound m_objFound;
        daltaRa.Common.DeckGroups.EnumObjUsed m_objUsed;
        bool m_objDispensed;
        bool m_objSkipped;

        /// <summary>
        /// Starts as Unchecked rather than the enum's zero value.
        /// </summary>
        daltaRa.Common.DeckGroups.EnumObjDiscarded m_objDiscarded = daltaRa.Common.DeckGroups.EnumObjDiscarded.Unchecked;
         
        daltaRa.Common.SubToolStatus m_subToolStatus;
        /// <summary>
        /// All three ready times start at the database default date, and they can be read back only
        /// through ReadyTime.
        /// </summary>
        DateTime m_readyForDispense = daltaRa.Database.DbEntityBase.GetDefaultDateTime();
        DateTime m_readyForAspirate = daltaRa.Database.DbEntityBase.GetDefaultDateTime();
        DateTime m_readyForAction = daltaRa.Database.DbEntityBase.GetDefaultDateTime();

        #endregion field

        public wfObj()
        {
        }

        #region properties

        public string SampleName
        {
            get { return m_sampleName; }
            set { m_sampleName = value; }
        }
        public string SampleType
        {
            get { return m_SampleType; }
            set { m_SampleType = value; }
        }
        public int ObjIndex
        {
            get { return m_objIndex; }
            set { m_objIndex = value; }
        }
        public int RackIndex
        {
            get { return m_rackIndex; }
            set { m_rackIndex = value; }
        }
        public int ObjPos
        {
            get { return m_objPos; }
            set { m_objPos = value; }
        }

        public string BarCode
        {
            get { return m_barCode; }
            set
            {
                // Setting the same barcode again returns early, so no PropertyChanged event fires
                // for it.
                if (m_barCode == value)
                    return;

                m_barCode = value;
                RaisePropertyChanged("BarCode");
            }
        }

        public float InTubeVolume
        {
            get 
            { 
                return m_inTubeVolume; 
            }
            set 
            {
                // Unlike the other notifying setters, this one stores and raises PropertyChanged
                // even when the value has not changed.
                m_inTubeVolume = value;
                RaisePropertyChanged("InTubeVolume");
            }
        }

        public float SetTubeVolume
        {
            get
            {
                return m_setTubeVolume;
            }
            set
            {
                if (m_setTubeVolume == value)
                    return;

                m_setTubeVolume = value;
                RaisePropertyChanged("SetTubeVolume");
            }
        }
        public float AccumulatedAspiratedVolume
        {
            get
            {
                return m_accumulatedAspiratedVolume;
            }
            set
            {
                if (m_accumulatedAspiratedVolume == value)
                    return;
                // A negative total is stored as zero, but the setter returns before
                // RaisePropertyChanged; for example, setting -2 on a value of 5 leaves 0 and sends
                // no event.
                if (value < 0.0f)
                {
                    m_accumulatedAspiratedVolume = 0.0f;
                    return;
                }
                m_accumulatedAspiratedVolume = value;
                RaisePropertyChanged("AccumulatedAspiratedVolume");
            }
        }
        public float AccumulatedDispensedVolume
        {
            get
            {
                return m_accumulatedDispensedVolume;
            }
            set
            {
                if (m_accumulatedDispensedVolume == value)
                    return;
                // Same rule as the aspirated total: a negative value becomes 0 with no change
                // notification.
                if (value < 0.0f)
                {
                    m_accumulatedDispensedVolume = 0.0f;
                    return;
                }
                m_accumulatedDispensedVolume = value;
                RaisePropertyChanged("AccumulatedDispensedVolume");
            }
        }

        public float Obj_X
        {
            get { return m_x; }
            set
            {
                // Exact float comparison, so any difference, however small, stores the value and
                // raises the event.
                if (m_x == value) 
                    return;

                m_x = value;
                RaisePropertyChanged("Obj_X");
            }
        }

        public float Obj_Y
        {
            get { return m_y; }
            set
            {
                if (m_y == value) 
                    return;

                m_y = value;
                RaisePropertyChanged("Obj_Y");
            }
        }

        public EnumObjFound ObjFound
        {
            get { return m_objFound; }
            set { m_objFound = value; }
        }

        /// <summary>
        /// Starts at -1, the same not-set value used by the height, length and cartridge type
        /// fields below.
        /// </summary>
        float m_cartridgeNeedleTouchedOff = -1f;
        /// <summary>
        /// Flagged when the cartridge needle must be touched off when it is first used
        /// </summary>
        public float CartridgeNeedleTouchedOff
        { 
            get { return m_cartridgeNeedleTouchedOff; }
            set { m_cartridgeNeedleTouchedOff = value; }
        }

        float m_objectHeight = -1f;
        public float ObjHeight
        {
            get { return m_objectHeight; }
            set { m_objectHeight = value; }
        }

        /// <summary>
        /// wfObjGroup.CreateObj writes this from its own -1 default, so it stays -1 unless a length
        /// is passed.
        /// </summary>
        float m_objectLength = -1f;
        public float ObjLength
        {
            get { return m_objectLength; }
            set { m_objectLength = value; }
        }

        int m_cartridgeTypeId = -1;
        public int CartridgeTypeId
        {
            get { return m_cartridgeTypeId; }
            set { m_cartridgeTypeId = value; }
        }

        public daltaRa.Common.DeckGroups.EnumObjDiscarded ObjDiscarded
        {
            get { return m_objDiscarded; }
            set { m_objDiscarded = value; }
        }

        public daltaRa.Common.DeckGroups.EnumObjUsed ObjUsed
        {
            get { return m_objUsed; }
            set { m_objUsed = value; }
        }

        public bool ObjDispensed
        {
            get { return m_objDispensed; }
            set { m_objDispensed = value; }
        }

        public bool ObjSkipped
        {
            get { return m_objSkipped; }
            set { m_objSkipped = value; }
        }

        #endregion properties

        #region XML serialization
        /// <summary>
        /// Load from Workflow file
        /// </summary>
        /// <param name="element">Workflow XML element</param>
        public void Load(XmlElement element)
        {
            // Writes the fields directly, so loading raises no PropertyChanged events; a missing
            // Volume falls back to 0.
            m_barCode = T4XmlTextReader.GetString(element, "Barcode");
            m_setTubeVolume = T4XmlTextReader.GetSingle(element, "Volume", 0);
        }

        /// <summary>
        /// Save to Workflow file
        /// </summary>
        /// <param name="bw">Workflow XML writer</param>
        public void Save(T4XmlTextWriter bw)
        {
            // Only a positive set volume and a non-empty barcode are written, each as
            // "ObjIndex:value"; for example, an object at index 3 holding 1.5 writes Volume
            // "3:1.5".
            if (m_setTubeVolume > 0)
                bw.Write("Volume", String.Format("{0}:{1}", this.ObjIndex, m_setTubeVolume));
            if (m_barCode != string.Empty)
                bw.Write("Barcode", String.Format("{0}:{1}", this.ObjIndex, m_barCode));
        }

        public override string ToString()
        {
            // Debug text only: indexes, status and the accumulated totals are not included.
            return String.Format(" X={0} Y={1} Volume={2} InTubeVolume={3} Barcode={4}",
                m_x, m_y, m_setTubeVolume, m_inTubeVolume, m_barCode);
        }

        #endregion XML serialization

        public daltaRa.Common.SubToolStatus SubToolStatus
        {
            get { return m_subToolStatus; }
            set { m_subToolStatus = value; }
        }

        public DateTime ReadyforDispense
        {
            // The three ready times are write-only properties; ReadyTime is the only reader.
            set { m_readyForDispense = value; }
        }

        public DateTime ReadyforAspirate
        {
            set { m_readyForAspirate = value; }
        }

        public DateTime ReadyforAction
        {
            set { m_readyForAction = value; }
        }

        /// <summary>
        /// Returns the stored time for the three React values handled here; any other value returns
        /// DateTime.Now, the moment of the call.
        /// </summary>
        public DateTime ReadyTime(daltaRa.Common.TaskData.React readyFor)
        {
            switch (readyFor)
            {
                case daltaRa.Common.TaskData.React.ReadyForDispense:
                    return m_readyForDispense;
                case daltaRa.Common.TaskData.React.ReadyForAspirate:
                    return m_readyForAspirate;
                case daltaRa.Common.TaskData.React.ReadyForAction:
                    return m_readyForAction;
                default:
                    return DateTime.Now;
            }
        }
    }

}
