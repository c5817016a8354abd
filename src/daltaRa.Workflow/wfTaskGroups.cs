#region Using Derivatives

using System;
using System.Xml;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Forms;

using TelroLix;
using TelroLix.Helpers;

using daltaRa.Common;
using daltaRa.Data;
using daltaRa.Commands;
using daltaRa.Tasks.Common;
using daltaRa.Tasks.Shake;
using daltaRa.Tasks.BCReader;
using daltaRa.Sampler;
using daltaRa.Database;
using daltaRa.Accessories;

#endregion

namespace daltaRa.Workflow
{
    /// <summary>
    /// Collection of workflow group task objects
    /// </summary>
    public class wfTaskGroups : List<wfTaskGroup>, IDisposable, IDbXmlPersist
    {
        private wfWorkflow m_workflow;
        public wfTaskGroups(wfWorkflow workflow)
        {
            m_workflow = workflow;
        }

        #region Implementation of IDisposable

        /// <summary>
        /// Dispose routine for workflow task group collection object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Dispose routine for workflow task group collection object.
        /// </summary>
        /// <param name="disposing">true for IDisposable dispose</param>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Every group is disposed and the list is cleared, even when one Dispose throws.
                // The exception is then swallowed, and any groups after the failed one are not
                // disposed.
                try
                {
                    for (int i = 0; i < this.Count; i++)
                    {
                        this[i].Dispose();
                    }
                    return;
                }
                catch
                {
                    return;
                }
                finally
                {
                    Clear();
                }
            }
        }

        #endregion

        #region IDbXmlPersist implementation method

        /// <summary>
        /// task group collection xml binding method for loading task group objects in a xml node
        /// </summary>
        /// <param name="parent">ref to the xml parnet node</param>
        /// <param name="options">options used to load tasks</param>
        public void Load(XmlElement parent, wfLoadOptions options)
        {
            XmlElement list = (XmlElement)parent.SelectSingleNode("TaskGroups");
            if (list == null)
                return;

            // Every child node is cast to XmlElement, so comments or text inside TaskGroups would
            // throw.
            int taskGroupsCount = list.ChildNodes.Count;
            EnumTaskType taskType = EnumTaskType.Separate;
            // The fallback type for groups whose XML type is Undefined depends on how many groups
            // the file has: more than one group gives Group, otherwise Separate.
            if (taskGroupsCount > 1)
            {
                taskType = EnumTaskType.Group;
            }

            for (int i = 0; i < taskGroupsCount; i++)
            {
                XmlElement childElement = (XmlElement)list.ChildNodes[i];
                wfTaskGroup taskGroup = new wfTaskGroup();
                taskGroup.Load(childElement, options, taskType);
                this.Add(taskGroup);
            }
        }

        /// <summary>
        /// method to write out the xml data node
        /// </summary>
        /// <param name="writer">T4xmlwriter</param>
        public void Save(T4XmlTextWriter writer)
        {
            writer.WriteStartElement("TaskGroups");
            for (int i = 0; i < this.Count; i++)
            {
                // Null entries are skipped, so saving and then loading again drops them.
                if (this[i] != null)
                {
                    wfTaskGroup taskGroup = ((wfTaskGroup)this[i]);

                    writer.WriteStartElement("TaskGroup");
                    taskGroup.Save(writer);
                    writer.WriteEndElement();
                }
            }
            writer.WriteEndElement();
        }

        #endregion
    }
}
