/*
 * Loads help content into the help table. Each entry is keyed by HelpKey and stored as ASCII bytes
 * of RTF text. ImportHelpData records an audit action, writes the built-in About page, then
 * imports every .rtf file in the help folder, and finally disposes both units of work. AddHelp is
 * the single write path: it updates the stored entry when the key exists and inserts otherwise,
 * with no version comparison. After a successful read, an imported file is deleted from disk
 * unless the Delete_RTF_Files_After_Import setting is false.
 */
using daltaRa.Database;
using daltaRa.BusinessLayer.AuditTrails;
using System;
using System.IO;
using daltaRa.Common;
using System.Text;
using daltaRa.BusinessLayer.Debug;

namespace daltaRa.BusinessLayer.Import
{
    public class ImportServiceHelp : IImportServiceHelp, IDisposable
    {
       public DbUnitOfWork _unitOfWork;
       public DbUnitOfWorkHelp _unitOfWorkHelp;
        private DebugService debugService = new DebugService();

        public ImportServiceHelp()
        {
            _unitOfWork = new DbUnitOfWork();
            _unitOfWorkHelp = new DbUnitOfWorkHelp();
        }

        /// <summary>
        /// Errors are only logged. Dispose is skipped if an import throws, and after it succeeds
        /// the instance cannot import again.
        /// </summary>
        public void ImportHelpData()
        {
            try
            {
                AuditTrailsService auditTrails = new AuditTrailsService();
                auditTrails.ReportAction("Import Record", "Help Files", EnumAuditEventLabel.IMPORT_HELP_FILE.ToString());

                ImportAbout();
                ImportHelp();

                Dispose();

            }
            catch (Exception ex)
            {
                SysDebug.WriteDebugError(ex);
            }
        }

        /// <summary>
        /// The About text keeps its angle-bracket placeholders unreplaced. Since AddHelp overwrites
        /// data for an existing key, this runs on every import and resets the About entry.
        /// </summary>
        public void ImportAbout()
        {
            DbHelp entity = new DbHelp();
            entity.HelpKey = "About";
            entity.Version = "1.0";
            string rtf = @"{\rtf1\ansi\ansicpg1252\deff0\nouicompat\deflang3081\deflangfe3081{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}}{\colortbl ;\red79\green129\blue189;\red0\green0\blue0;\red0\green0\blue255;}{\*\generator Riched20 10.0.19041}{\*\mmathPr\mdispDef1\mwrapIndent1440 }\viewkind4\uc1\pard\nowidctlpar\cf1\b\f0\fs28 About daltaRa\cf0\b0\fs24\par\par\par\par\b\fs20 daltaRa Sample preparation Workstation:\b0\fs24\par\fs20 Serial Number:\tab\tab\tab <SerialNo>\fs24\par\par\b\fs20 Software\b0 :\fs24\par\fs20 Software Version:\tab\tab <SoftwareVersion>\fs24\par\par\fs20 Firmware Version Main:\tab\tab <FirmwareVersionMain>\fs24\par\fs20 Firmware Version Sub :\tab\tab <FirmwareVersionSub>\fs24\par\par\par\pard\nowidctlpar\sl200\slmult0\fs20 Copyright\cf2\fs21  \'a9 \fs20 daltaRa Pty Ltd <year>\fs24\par\pard\nowidctlpar\fs20   \fs24\par\fs20 daltaRa is a registered trademark of daltaRa Pty. Ltd.\fs24\par\par\fs20 For support, downloads or general information visit:\par[[https://www.vendor-site.example/#WEB:]]\f0\fs24\par\par\fs20 For service or general inquiries email:\fs24\par\fs20 support@vendor-site.example\par}";
            entity.HelpData = Encoding.ASCII.GetBytes(rtf);
            AddHelp(entity);
        }

        /// <summary>
        /// Stores the fallback entry in the database and also writes it as an .rtf file into the
        /// help folder. The returned string is always empty.
        /// </summary>
        public string ImportNotAvailableTemplate()
        {
            DbHelp notAvailable = new DbHelp();
            notAvailable.HelpKey = "Not Available";
            notAvailable.Version = "1.0";
            string rtf = @"{\rtf1\ansi\ansicpg1252\deff0\deflang3081{\fonttbl{\f0\fswiss\fprq2\fcharset0 Arial;}}{\colortbl ;\red0\green0\blue255;}{\*\generator Msftedit 5.41.21.2510;}\viewkind4\uc1\pard\sl276\slmult1\b\f0\fs20\par\fs28 <<CATEGORY>>\par\par\fs22 Help Error: \par\b0\fs20 Information on the above subject is not available. \par}";
            notAvailable.HelpData = Encoding.ASCII.GetBytes(rtf);
            AddHelp(notAvailable);
            File.WriteAllBytes(Path.Combine(daltaRaSpecialFolders.HelpFolder, "Not Available.rtf"), notAvailable.HelpData);
            notAvailable = null;

            return "";
        }

        /// <summary>
        /// The key and version come from the file name. Text before the first "[" is trimmed to
        /// give the key, and the text between the square brackets gives the version. A file whose
        /// name has no version would leave Version empty, and AddHelp then keeps the stored
        /// version.
        /// </summary>
        private void ImportHelp(FileInfo fileInfo)
        {
            StreamReader sr = new StreamReader(fileInfo.FullName);

            string fileName = fileInfo.Name.Replace(".rtf", "");
            string helpKey = MyString.GetSplit(0, fileName, "[").Trim();
            string version = MyString.ExtractBetween(fileName, "[", "]");

            DbHelp entity = null;
            bool deleteFile = false;
            try
            {
                string fileContents = ReadFile(sr);
                // A file of fewer than two characters is logged and skipped, but still marked for
                // deletion.
                if (fileContents.Length < 2)
                {
                    SysDebug.WriteDebugError($"Error importing Help file: {fileInfo}");
                    deleteFile = true;
                    return;
                }

                entity = new DbHelp();
                entity.HelpKey = helpKey;
                entity.Version = version;
                entity.HelpData = Encoding.ASCII.GetBytes(fileContents);
                AddHelp(entity);
                deleteFile = true;
            }
            finally
            {
                // The reader is closed before the delete below, because the delete could fail
                // while the file is still held open.
                if (sr != null)
                {
                    sr.Close();
                    sr.Dispose();
                    sr = null;
                }

                entity = null;
                // Deletion defaults to on and also runs for files that were skipped.
                if (deleteFile && _unitOfWork.Settings.GetBool("Delete_RTF_Files_After_Import", true) == true)
                {
                    File.Delete(fileInfo.FullName);
                }
            }
        }

        public void ImportHelp()
        {
            string folder = daltaRaSpecialFolders.HelpFolder;
            DirectoryInfo folderInfo = new DirectoryInfo(folder);

            ImportHelp(folderInfo);
        }

        public void ImportHelp(string folder)
        {
            ImportHelp(new DirectoryInfo(folder));
        }

        /// <summary>
        /// A missing folder is created, so a fresh install imports nothing without failing. Each
        /// file is imported in its own try block, so one bad file is logged and the rest still
        /// load.
        /// </summary>
        public void ImportHelp(DirectoryInfo folderInfo)
        {
            if (folderInfo.Exists == false)
            {
                folderInfo.Create();
            }

            FileInfo[] files = folderInfo.GetFiles("*.rtf");
            for (int i = 0; i < files.Length; i++)
            {
                try
                {
                    ImportHelp(files[i]);
                }
                catch (Exception ex)
                {
                    SysDebug.WriteDebugError($"Error importing Help file: {files[i]}");
                    SysDebug.WriteDebugError(ex);
                }
            }
        }

        /// <summary>
        /// On an existing key, the data is always overwritten, but the version changes only when
        /// the new one is non-empty.
        /// </summary>
        private void AddHelp(DbHelp entity)
        {
            if (_unitOfWorkHelp.Help.Contains(entity.HelpKey))
            {
                DbHelp record = _unitOfWorkHelp.Help.GetSingle(entity.HelpKey);
                record.HelpData = entity.HelpData;
                if (entity.Version != string.Empty)
                {
                    record.Version = entity.Version;
                }
                _unitOfWorkHelp.Help.SaveChanges();
            }
            else
            {
                _unitOfWorkHelp.Help.Add(entity);
                _unitOfWorkHelp.Help.SaveChanges();
            }
        }

        private string ReadFile(StreamReader sr)
        {
            string rtf = sr.ReadToEnd();

            return rtf;
        }

        #region IDisposable Members
        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both units of work are released and nulled, which makes repeat calls harmless.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_unitOfWork != null) { _unitOfWork.Dispose(); _unitOfWork = null; }
                if (_unitOfWorkHelp != null) { _unitOfWorkHelp.Dispose(); _unitOfWorkHelp = null; }
            }
        }
        #endregion
    }
}
