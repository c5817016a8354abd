using System;
using System.Data.Linq;
using System.IO;
using daltaRa.Common;

namespace daltaRa.Database
{
    /// <summary>
    /// Imports the help pages, RTF files named "Key [Version].rtf" in the help folder, into the
    /// Help table of the given context; an existing key gets the new text.
    /// </summary>
    public class HelpImporter : IDisposable
    {
        private DbHelpRepository m_help;

        public HelpImporter(DataContext dataContext)
        {
            m_help = new DbHelpRepository(dataContext);
        }

        /// <summary>
        /// The About page, from About.rtf in the help folder.
        /// </summary>
        public void ImportAbout()
        {
            var file = new FileInfo(Path.Combine(daltaRaSpecialFolders.HelpFolder, "About.rtf"));
            if (file.Exists)
                Import(file);
        }

        public void ImportHelp()
        {
            var folder = new DirectoryInfo(daltaRaSpecialFolders.HelpFolder);
            if (!folder.Exists)
                folder.Create();
            foreach (var file in folder.GetFiles("*.rtf"))
                Import(file);
        }

        private void Import(FileInfo file)
        {
            string name = Path.GetFileNameWithoutExtension(file.Name);
            string helpKey = name.Split('[')[0].Trim();
            string version = name.Contains("[") ? name.Substring(name.IndexOf('[') + 1).TrimEnd(']').Trim() : string.Empty;

            DbHelp entity = m_help.GetSingle(helpKey);
            if (entity == null)
            {
                entity = new DbHelp { HelpKey = helpKey };
                m_help.Add(entity);
            }
            entity.HelpData = File.ReadAllBytes(file.FullName);
            if (version != string.Empty)
                entity.Version = version;
            m_help.SaveChanges();
        }

        public void Dispose()
        {
            if (m_help != null)
            {
                m_help.Dispose();
                m_help = null;
            }
        }
    }
}
