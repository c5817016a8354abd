/*
 * Describes one rack on the deck: its rack class, its deck index and position, the largest set
 * tube volume and a default object height. Load reads these from workflow XML and checks the class
 * exists in SysData.UofW.RackClasses. It then compares the stored height with that class and
 * appends warning text to AppGlobals.WF_WARNING.RACK when the height is missing or does not match;
 * Save writes the values back. An unknown class stops the load: RackClassLoadError shows a message
 * through wfGraphicRouter and waits for a reply, and then Load throws.
 */
using System;
using System.Xml;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using TelroLix.Core;
using TelroLix.Helpers;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Rack, where a collection of wfRack objects would make a set of racks in a given system type...
    /// </summary>
    public class wfRack : ObservableObject, IDisposable
    {
        #region fields

        string m_ClassID = string.Empty;
        string m_installedSubTool = "";
        int m_position;            //- rack position 0 ~ 22 (if Rack after Reorganize)
        int m_index;               //- rack index within the deck (0 ~ 22)
        /// <summary>
        /// wfRacks.Load sets this true for each loaded rack, and wfRacks.Save writes only racks
        /// where it is true.
        /// </summary>
        bool m_isUsed;
        float m_maxTubeVolume;      //- max tube volume; value set in the order file
        /// <summary>
        /// Zero or negative means not set, and the DefaultObjHeight getter then falls back to the
        /// rack class.
        /// </summary>
        float m_defaultObjHeight;

        #endregion fields

        #region contructor

        /// <summary>
        /// Parameterless constructor required for serialization
        /// </summary>
        public wfRack() { }
        public wfRack(int index, string rackClassID)
        {
            m_index = index;
            m_ClassID = rackClassID;
        }
        #endregion constructor

        #region public  members

        /// <summary>
        /// using the IDisposable interface to suppress finalization
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// using the IDisposable interface to dispose of objects
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
        }

        public string ClassID
        {
            get
            {
                return m_ClassID;
            }
            set
            {
                if (m_ClassID == value)
                    return;

                m_ClassID = value;
                RaisePropertyChanged("ClassID");
            }
        }

        public int Position
        {
            get { return m_position; }
            set
            {
                if (m_position == value)
                    return;

                m_position = value;
                RaisePropertyChanged("Position");
            }
        }

        public int Index
        {
            get { return m_index; }
            set
            {
                if (m_index == value)
                    return;
                m_index = value;
                RaisePropertyChanged("Index");
            }
        }

        public bool IsUsed
        {
            get { return m_isUsed; }
            // Raises PropertyChanged on every set, even when the value is unchanged.
            set
            {
                m_isUsed = value;
                RaisePropertyChanged("IsUsed");
            }
        }

        public float MaxTubeVolume
        {
            get { return m_maxTubeVolume; }
            set { m_maxTubeVolume = value; }
        }

        public string InstalledSubTool
        {
            get { return m_installedSubTool; }
            set { m_installedSubTool = value; }
        }

        public float DefaultObjHeight
        {
            get
            {
                // Fallback order: the stored value if above 0; otherwise the class Height when its
                // DefaultObjVolumeRange starts with "<"; otherwise DefaultObjHeight_Min when it is
                // above -1; otherwise 0. For example, a stored -1 with a class minimum of 12.5
                // returns 12.5.
                if (m_defaultObjHeight > 0) return m_defaultObjHeight;                                     // if set..

                if (SysData.UofW.RackClasses.GetSingle(this.ClassID).DefaultObjVolumeRange.StartsWith("<"))
                    return SysData.UofW.RackClasses.GetSingle(this.ClassID).Height;

                if (SysData.UofW.RackClasses.GetSingle(this.ClassID).DefaultObjHeight_Min > -1.0f)
                    return SysData.UofW.RackClasses.GetSingle(this.ClassID).DefaultObjHeight_Min;

                return 0f;
            }
            set {m_defaultObjHeight = value; }
        }


        #endregion public members

        #region XML serialization

        /// <summary>
        /// Load from Workflow file
        /// </summary>
        /// <param name="element">Workflow XML element</param>
        public void Load(XmlElement element)
        {
            bool tmpHeightLoad = false, tmpHeightInfo = false;

            // Index is the slot that wfRacks.Load uses to place this rack in its list.
            m_index = T4XmlTextReader.GetInt(element, "Index");

            m_ClassID = T4XmlTextReader.GetString(element, "ClassID");
            // An empty ClassID makes the loader try RackClassID instead.
            if (m_ClassID == string.Empty)
            {
                m_ClassID = T4XmlTextReader.GetString(element, "RackClassID");       // older generation
            }
            // An unknown class first blocks in RackClassLoadError until the dialog is answered,
            // then throws with the same text, ending the load.
            if (!SysData.UofW.RackClasses.Contains(this.m_ClassID))
            {
                throw new Exception(RackClassLoadError(this.m_ClassID));
            }


            DbRackClass rackClass = SysData.UofW.RackClasses.GetSingle(this.m_ClassID);

            m_position = T4XmlTextReader.GetInt(element, "Position");
            MaxTubeVolume = T4XmlTextReader.GetSingle(element, "SetVolume", -1);

            // A missing SetVolume leaves -1, and that alone marks the height for the class check
            // below.
            if (MaxTubeVolume == -1) tmpHeightLoad = true;                                                      // default value set to -1

            InstalledSubTool = T4XmlTextReader.GetString(element, "InstalledSubTool", "");
            // Goes through the setter, so a missing ObjHeight stores -1 in m_defaultObjHeight.
            DefaultObjHeight = T4XmlTextReader.GetSingle(element, "ObjHeight", -1);

            #region support for ObjHeights from task file

            if (m_defaultObjHeight == -1f) tmpHeightLoad = true;   // check against class file - calc needed
            else
            {
                System.Collections.Generic.List<float> heightsList = rackClass.GetHeights();

                // A stored height is accepted when it equals the class default, when the class has
                // no height list, or when Compare.IsSame matches one entry; for example, 35
                // against a default of 40 and heights [40, 50] is flagged.
                if (m_defaultObjHeight != rackClass.DefaultObjectHeight && heightsList != null
                    && !heightsList.Exists(height => Compare.IsSame(height, m_defaultObjHeight)))     // if a task file was tampered, etc
                {
                    tmpHeightLoad = true;
                    tmpHeightInfo = true;
                }
            }

            if (tmpHeightLoad)
            {
                // For a class whose volume range holds a comma, only a missing-parameter warning
                // with the 1-based deck position is added, and the height is left as loaded.
                if (rackClass.DefaultObjVolumeRange.Contains(","))
                {
                    AppGlobals.WF_WARNING.RACK.msg___parameter_missing += "█" + rackClass.Name.Replace(',', '\0')
                        + String.Format(" at deck position: {0}", m_index + 1);
                }
                else if (tmpHeightInfo)
                {
                    // A height outside the class list adds a warning with the rack name, 1-based
                    // position, current and expected heights, and then resets the height to the
                    // class default. When only the missing-value flag is set and the range has no
                    // comma, nothing changes here and the getter's fallback applies.
                    AppGlobals.WF_WARNING.RACK.msg___default_obj_height_incorrect +=
                        "█" + String.Format("• [{0}] at Position {1} ", rackClass.Name.Replace(',', '\0'), m_position + 1) +
                        String.Format("-> Current Height: {0}mm.", m_defaultObjHeight) +
                        String.Format(" Expected Height: {0}mm", rackClass.DefaultObjectHeight);

                    this.DefaultObjHeight = rackClass.DefaultObjectHeight;
                }
            }
            #endregion support for ObjHeights from task file
        }

        public static string RackClassLoadError(string rackClassID)
        {
            // The message text ends with ",OK".
            string rackClassError = string.Format("The Workflow cannot be loaded.\n" +
                                                  "The Workflow requires the Rack Class {0}.\n" +
                                                  "Please ensure this Rack Class is installed then re-open the Workflow." +
                                                  "\n\nPlease contact Tech Support if you need assistance.,OK", rackClassID);
            // The dialog reply is discarded; only the message text is returned, for Load to throw.
            FireCommandWithMultiThreadCheck(EnumGraphicCommandID.FORM_MESSAGE, rackClassError);
            return rackClassError;
        }

        public static string FireCommandWithMultiThreadCheck(EnumGraphicCommandID id, string args)
        {

            // Both reply fields are cleared first, so a reply left from an earlier dialog is not
            // taken as this one's.
            Common.Msg.dialogMessage = string.Empty;
            Common.Msg.dialogReply = System.Windows.Forms.DialogResult.None;
            wfGraphicRouter.FireCommand(id, args);
            // Polls every 20 ms with no timeout and returns the reply in upper case (for example
            // "OK"), or the message text in upper case if that is set first; DoEvents runs only in
            // multithread mode, otherwise the loop just sleeps until the fields are set elsewhere.
            while (true)
            {
                if (Common.Msg.dialogReply.ToString().ToUpper() != "NONE")
                    return Common.Msg.dialogReply.ToString().ToUpper();
                if (Common.Msg.dialogMessage != "")
                    return Common.Msg.dialogMessage.ToUpper();

                System.Threading.Thread.Sleep(20);

                if (Status.MultiThreadMode)
                    System.Windows.Forms.Application.DoEvents();
            }
        }
        /// <summary>
        /// Save to Workflow file
        /// </summary>
        /// <param name="bw"></param>
        public void Save(T4XmlTextWriter bw)
        {
            // InstalledSubTool is written only when non-empty, matching Load's empty-string
            // default.
            if (m_installedSubTool != string.Empty) bw.Write("InstalledSubTool", m_installedSubTool);

            // Reads through the getter, so a height that was never set saves the class fallback,
            // rounded to two places (37.456 becomes 37.46).
            bw.Write("ObjHeight", Math.Round(this.DefaultObjHeight, 2));
            bw.Write("Index", m_index);
            bw.Write("ClassID", m_ClassID);
            bw.Write("Position", m_position);
            // A set volume that was missing on load is saved as -1, so the next Load again flags
            // the height for checking.
            bw.Write("SetVolume", m_maxTubeVolume);
        }

        public override string ToString()
        {
            return string.Format("RackClassID={0}, Position={1}", m_ClassID, m_position);
        }
        #endregion XML serialization
    }
}
