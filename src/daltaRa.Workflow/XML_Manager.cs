using System.IO;
using System.Xml;

namespace daltaRa.Workflow
{
    /// <summary>
    /// Edits a saved workflow file in place.
    /// </summary>
    public static class XML_Manager
    {
        /// <summary>
        /// Sets the Description in the Header of a workflow file, as wfWorkflow writes and reads
        /// it. A missing file is left alone.
        /// </summary>
        public static void UpdateDescription(FileInfo fileInfo, string text)
        {
            if (!fileInfo.Exists)
                return;

            XmlDocument doc = new XmlDocument();
            doc.Load(fileInfo.FullName);
            XmlElement header = doc.DocumentElement["Header"];
            if (header == null)
                return;

            header.SetAttribute("Description", text);
            doc.Save(fileInfo.FullName);
        }
    }
}
