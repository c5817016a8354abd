using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Xml;
using daltaRa.Common;
using daltaRa.Database;
using TelroLix.Helpers;

namespace daltaRa.Sampler
{
    /// <summary>
    /// A collection of wfDeckGroup objects
    /// </summary>
    public class wfDeckGroups : List<wfDeckGroup>, IDisposable, IDbXmlPersist
    {
        #region constructor

        /// <summary>
        /// Constructor - required for serialization
        /// </summary>
        public wfDeckGroups() { }

        #endregion constructor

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
            // Only managed items are released; a call from a finalizer does nothing.
            if (!disposing)
                return;
            try
            {
                // Null slots left by the index padding in Load are skipped; any exception while
                // disposing is swallowed, and the list is cleared in every case.
                for (int i = 0; i < this.Count; i++)
                {
                    var item = this[i];
                    if (item != null)
                        item.Dispose();
                }
            }
            catch { }
            finally
            {
                Clear();
            }
        }

        #endregion IDisposable Members

        #region methods

        /// <summary>
        /// load <see cref="wfDeckGroup"/> collection
        /// </summary>
        /// <param name="parent"></param>
        /// <param name="options"></param>
        public void Load(XmlElement parent, wfLoadOptions options)
        {
            try
            {
                XmlElement elements = (XmlElement)parent.SelectSingleNode("DeckGroups");

                if (elements == null)
                {
                    // Older task files store the same content under "ObjGroups"; if neither
                    // element exists the collection is left as it was.
                    elements = (XmlElement)parent.SelectSingleNode("ObjGroups");  // backward compatibility for task filenames
                    if (elements == null) return;

                }

                int count = elements.ChildNodes.Count;
                for (int i = 0; i < count; i++)
                {
                    XmlNode node = elements.ChildNodes[i];

                    var tubeGroup = new wfDeckGroup();
                    tubeGroup.Load((XmlElement)node, options);

                    // tubeGroup is never null here; every group read from the file is marked used
                    // so that Save writes it back.
                    if (tubeGroup != null) tubeGroup.IsUsed = true;

                    // GroupIndex is used as the list position, so the list is padded with nulls up
                    // to that index first; without the padding the assignment would throw when groups
                    // are missing or arrive out of order.
                    if (tubeGroup.GroupIndex > this.Count - 1)
                    {
                        for (int j = this.Count; j < tubeGroup.GroupIndex + 1; j++)
                        {
                            this.Add(null);
                        }
                    }
                    // The group replaces the slot at its index, so positions match GroupIndex.
                    this[tubeGroup.GroupIndex] = tubeGroup;
                }

            }
            catch { throw; }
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
            writer.WriteStartElement("DeckGroups");
            for (int i = 0; i < this.Count; i++)
            {
                var t = this[i];
                // Null padding slots and unused groups are not written, so the saved file holds
                // only real groups while the element itself is always written, even when empty.
                if (t != null && t.IsUsed)
                {
                    writer.WriteStartElement("DeckGroup");
                    t.Save(writer);
                    writer.WriteEndElement();
                }
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Find DeckGroup
        /// </summary>
        /// <param name="groupNo"></param>
        /// <returns></returns>
        public wfDeckGroup Find(int groupNo)
        {
            // Null padding slots in the list are skipped by the predicate.
            return Find(delegate(wfDeckGroup c) { return c != null && c.GroupIndex == groupNo; });
        }


        #endregion methods
    }
}
