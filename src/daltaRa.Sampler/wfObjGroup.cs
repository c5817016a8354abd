/*
 * Keeps the wfObj list for one plate or tube group and moves set volumes and barcodes between it
 * and the workflow XML. The objects must be created first with Load(int) or CreateObj, because
 * Load(XmlElement, ...) writes into existing slots by index and never adds any. While that load
 * runs, MaxTubeSetVolume records the largest set volume, and TotalVolume sums the set volumes
 * across the group.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using daltaRa.Common;
using daltaRa.Database;
using System.Windows.Forms;
using TelroLix.Helpers;
using System.Xml;

namespace daltaRa.Sampler
{
    /// <summary>
    /// Contains the definition for the Object Group (Plate or Tube) where
    /// a collection of wfObj objects or Objs is a part of a wfObjGroup object, like tubes on a plate...
    /// </summary>
    public class wfObjGroup : List<wfObj>, IDisposable, IDbXmlPersist
    {
        /// <summary>
        /// Only ever raised during Load(XmlElement, ...), never lowered; starting from 0, loading
        /// the volumes 2, 5 and 3 leaves it at 5.
        /// </summary>
        public float MaxTubeSetVolume;

        #region IDbXmlPersist Implementation

        public wfObjGroup() { }

        #endregion IDbXmlPersist Implementation

        #region IDisposable Members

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
            if (disposing)
            {
                try
                {
                    // Only empties the list; the wfObj items themselves are not disposed.
                    this.Clear();
                }
                catch { }
            }
        }

        #endregion IDisposable Members

        #region methods

        /// <summary>
        /// alternative load method for BACKWARD COMPATIBILITY
        /// </summary>
        /// <param name="parent"></param>
        public void Load(XmlElement parent, wfLoadOptions options)
        {
            try
            {
                XmlElement element = (XmlElement)parent.SelectSingleNode("Objects");
                // Without an Objects element nothing is applied, and the existing objects keep
                // their values.
                if (element == null) return;

                string barCode = "";
                string volume = "";
                int listIndex = 0;

                int count = element.ChildNodes.Count;

                for (int i = 0; i < count; i++)
                {
                    XmlNode node = element.ChildNodes[i];

                    barCode = T4XmlTextReader.GetString((XmlElement)node, "Barcode");
                    volume = T4XmlTextReader.GetString((XmlElement)node, "Volume");
                    // A child's position is the default target, used for entries that carry no
                    // "index:" prefix.
                    listIndex = i;

                    // Volume or BarCode is denoted as "Tube Index : Value"
                    if (volume != string.Empty)
                    {
                        // "2:0.5" sends 0.5 to the object at index 2, while a plain "0.5" goes to
                        // the object at the child's own position i.
                        if (volume.Contains(":"))  // new format
                        {
                            listIndex = Convert.ToInt16(MyString.GetSplit(0, volume, ":"));
                            volume = MyString.GetSplit(1, volume, ":");
                        }

                        // The slot must already exist: an index at or beyond Count throws
                        // ArgumentOutOfRangeException, which is rethrown to the caller.
                        this[listIndex].SetTubeVolume = Convert.ToSingle(volume);
                        if (this[listIndex].SetTubeVolume > MaxTubeSetVolume) MaxTubeSetVolume = this[listIndex].SetTubeVolume;
                    }

                    if (barCode != string.Empty)
                    {
                        // A barcode prefix overrides listIndex; without one, the barcode goes to
                        // the index the volume parse left, so an unprefixed barcode follows a
                        // prefixed volume in the same node.
                        if (barCode.Contains(":"))
                        {
                            listIndex = Convert.ToInt16(MyString.GetSplit(0, barCode, ":"));
                            barCode = MyString.GetSplit(1, barCode, ":");
                        }
                
                        this[listIndex].BarCode = barCode;
                    }
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }
        /// <summary>
        /// Appends objCount new objects numbered 0 to objCount-1; on a non-empty list the numbering
        /// still restarts at 0, and a count of 0 or less adds nothing.
        /// </summary>
        public void Load(int objCount)
        {
            try
            {

                for (int i = 0; i < objCount; i++)
                {
                    wfObj objItem = new wfObj();
                    objItem.ObjIndex = i;
                    this.Add(objItem);
                }
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        /// <summary>
        /// Same as Load(int), but each object also gets the given length and cartridge type; the -1
        /// defaults match wfObj's not-set values.
        /// </summary>
        public void CreateObj(int objCount, float objLength = -1f, int cartTypeId = -1)
        {
            for (int i = 0; i < objCount; i++)
            {
                wfObj objItem = new wfObj();
                objItem.ObjIndex = i;
                objItem.ObjLength = objLength;
                objItem.CartridgeTypeId = cartTypeId;
                this.Add(objItem);
            }
        }

        /// <summary>
        /// save to Workflow file
        /// </summary>
        /// <param name="writer"></param>
        public void Save(T4XmlTextWriter writer)
        {
            bool isVolumeExisted = false, isBarcodeExisted = false;
            for (int i = 0; i < this.Count; i++)
            {
                // The scan stops at the first object that has either value, because it only
                // decides whether an Objects element is written at all; an empty or blank group
                // writes nothing.
                if (this[i].SetTubeVolume > 0) { isVolumeExisted = true; break; }
                if (this[i].BarCode != string.Empty) { isBarcodeExisted = true; break; }
            }

            if (isVolumeExisted || isBarcodeExisted)
            {
                writer.WriteStartElement("Objects");
                for (int i = 0; i < this.Count; i++)
                {
                    // Blank objects are skipped, so the saved children are not positional; each
                    // one carries its index prefix from wfObj.Save, which lets Load place it back.
                    if (this[i].SetTubeVolume > 0 || this[i].BarCode != string.Empty)
                    {
                        var obj = this[i];
                        writer.WriteStartElement("Object");
                        obj.Save(writer);
                        writer.WriteEndElement();
                    }
                }
                writer.WriteEndElement();
            }
        }

        /// <summary>
        /// Gets total volume of tubes in the group
        /// </summary>
        public double TotalVolume
        {
            get
            {
                // Adds each float set volume into a double; for example, 1.5, 0 and 2 give 3.5,
                // and an empty group gives 0.
                double volBypassPipette = 0;

                for (int i = 0; i < this.Count; i++)
                {
                    wfObj objItem = this[i];
                    volBypassPipette += objItem.SetTubeVolume;
                }

                return (volBypassPipette);
            }
        }
        #endregion methods
    }
}
