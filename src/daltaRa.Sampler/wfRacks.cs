/*
 * Keeps the workflow racks in a list whose slot number equals each rack's Index, with null in deck
 * slots that have no rack. Load fills 23 null slots and then replaces them one rack at a time.
 * Save writes only the used racks, while GetByIndex and GetDeckIndexforWFRack look racks up by
 * their Index property rather than by slot. The Invalidated and PropertyChanged events are raised
 * only when their Fire methods are called.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Database;
using TelroLix.Helpers;
using System.Xml;

namespace daltaRa.Sampler
{
    /// <summary>
    /// contains all of the workflow racks
    /// </summary>
    public class wfRacks : List<wfRack>, IDisposable, IDbXmlPersist
    {
        #region constructor

        /// <summary>
        /// Constructor - required for serialization
        /// </summary>
        public wfRacks()
        {
        }

        #endregion constructor

        #region methods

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
                    // Each non-null rack is disposed and any error is swallowed; the finally block
                    // clears the list in every case.
                    for (int i = 0; i < this.Count; i++)
                    {
                        var r = this[i];
                        if (r != null)
                            r.Dispose();
                    }
                }
                catch { }
                finally
                {
                    Clear();
                }
            }
        }

        /// <summary>
        /// load <see cref="wfRack"/> collection
        /// </summary>
        /// <param name="parent"></param>
        /// <param name="options"></param>
        public void Load(XmlElement parent, wfLoadOptions options)
        {
            XmlElement elements = (XmlElement)parent.SelectSingleNode("Racks");

            // Without a Racks element the list is left as it is, with no padding added.
            if (elements == null) return;

            // Adds 23 slots (0 to 22) so RemoveAt and Insert below can address any rack Index in
            // that range; an Index outside it throws.
            for (int i = 0; i <= 22; i++)
            {
                this.Add(null);
            }

            // Clears earlier parameter warnings, so the text each wfRack.Load appends describes
            // only this load.
            AppGlobals.WF_WARNING.RACK.Reset(AppGlobals.WF_WARNING.RACK.WarningType.Parameter);
            int count = elements.ChildNodes.Count;
            for (int i = 0; i < count; i++)
            {
                XmlNode node = elements.ChildNodes[i];

                var tg = new wfRack();

                // wfRack.Load throws for a class that is not installed, which ends this loop with
                // the racks loaded so far left in place.
                tg.Load((XmlElement)node);
                tg.PropertyChanged += new PropertyChangedEventHandler(tg_PropertyChanged);
                tg.IsUsed = true;
                // Removing and then inserting at the same index replaces that slot and keeps Count
                // at 23; a later rack with the same Index replaces an earlier one.
                RemoveAt(tg.Index);
                this.Insert(tg.Index, tg);  // assigns to each object index within the complete deck
            }

        }
        public float Set_MaxTubeVolume()
        {
            return (1f);
        }

        private void tg_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
        }

        /// <summary>
        /// save to Workflow file
        /// </summary>
        /// <param name="writer"></param>
        public void Save(T4XmlTextWriter writer)
        {
            writer.WriteStartElement("Racks");
            for (int i = 0; i < this.Count; i++)
            {
                var t = this[i];
                // Null slots and racks not marked used are skipped.
                if (t != null && t.IsUsed)
                {
                    writer.WriteStartElement("Rack");
                    t.Save(writer);
                    writer.WriteEndElement();
                }
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Returns Rack obj
        /// </summary>
        /// <param name="index">index</param>
        /// <returns>wfRack obj</returns>
        public wfRack GetByIndex(int index)
        {
            wfRack rack = null;
            for (int i = 0; i < this.Count; i++)
            {
                if (this[i] == null) continue;
                // Matches on the rack's Index property and returns the first hit, or null when
                // none matches.
                if (this[i].Index == index)
                {
                    rack = this[i];
                    break;
                }
            }
            return rack;
        }

        #endregion methods

        // finds the DECK INDEX of the WORKFLOW RACK if assigned to a given rack position
        public int GetDeckIndexforWFRack(int index)
        {
            // The deck racks are fetched once per call, and the returned value is a position in
            // this list.
            var racks = SysData.UofW.Racks.GetAll().ToList();
            
            for (int i = 0; i < this.Count; i++)
            {
                if (this[i] == null) continue;
                if (this[i].Index == index)
                {
                    for (int j = 0; j < racks.Count; j++)
                    {
                        // Pairs the workflow rack with the deck rack at the same Position; for
                        // example, workflow Index 4 at Position 7, matched by the third deck rack,
                        // returns 2.
                        if (racks[j].Position == this[i].Position)
                        {
                            return j;       //--- deck index (0...)
                        }
                    }
                }
            }

            // Returns -1 when no rack has that Index or no deck rack shares its position.
            return (-1);
        }

        public event EventHandler Invalidated;

        public void FireInvalidated()
        {
            // Raised synchronously on the calling thread; with no subscribers nothing happens.
            if (Invalidated != null)
            {
                Invalidated(this, new EventArgs());
            }
        }
        /// <summary>
        /// Uses a plain EventHandler with empty EventArgs, so subscribers are not told which
        /// property changed.
        /// </summary>
        public event EventHandler PropertyChanged;

        public void FirePropertyChanged()
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new EventArgs());
            }
        }
    }
}
