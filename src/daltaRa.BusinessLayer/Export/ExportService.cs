using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Windows.Forms;
using CsvHelper;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.Export;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Database;
using daltaRa.Database.WorkflowReports;
using CsvConfiguration = CsvHelper.Configuration.Configuration;

namespace daltaRa.BusinessLayer
{
    /// <summary>
    /// Exports audit trails, workflow reports and workflows to CSV, PDF (through Db_To_PDF) and XML
    /// files, and copies, zips and unzips folders for backup and restore.
    /// </summary>
    public class ExportService : IExportService
    {
        public enum Enum_Repo { AuditTrail, AuditTrailPDF, WorkflowReportsPDF }

        /// <summary>
        /// One entry of Export's options array per member, in this order.
        /// </summary>
        public enum Enum_Options { AuditTrails, WorkflowReports, Workflows }

        public delegate string MethodPointer(string msg, string buttons);
        public static MethodPointer ShowMessage;

        /// <summary>
        /// Text of the last failed export; empty after a successful one or ClearExceptionData.
        /// </summary>
        public static string m_exceptionDetails = "";

        // Audit description labels used for export events.
        public const string EXPORT__NO_DATE = nameof(EnumAuditEventLabel.EXPORT_NO_DATE);
        public const string EXPORT__SINGLE_DATE = nameof(EnumAuditEventLabel.EXPORT_SINGLE_DATE);
        public const string EXPORT__MULTI_DATE = nameof(EnumAuditEventLabel.EXPORT_MULTIPLE_DATES);

        private const string FILE_NAME_SEPERATOR = "_";

        private readonly bool m_silent;
        private readonly string m_exportFolder;
        private string m_exportPath = "";
        private string m_log = "";

        private readonly AuditTrailsService m_auditService = new AuditTrailsService();
        private readonly WorkflowReportsService m_reportsService = new WorkflowReportsService();

        /// <param name="silent">No messages are shown (backup).</param>
        /// <param name="exportFolder">Folder Export writes into; empty for the export folder under
        /// the program data.</param>
        public ExportService(bool silent, string exportFolder)
        {
            m_silent = silent;
            m_exportFolder = exportFolder;
        }

        /// <summary>
        /// Writes the chosen data into the export folder. The range runs from the start of the From
        /// day to the end of the To day; with the To picker disabled every record is exported.
        /// </summary>
        public void Export(bool[] options, ref Label percentageLabel, ref ProgressBar progressBar,
            ref DateTimePicker dateTimePickerFrom, ref DateTimePicker dateTimePickerTo, ref TextBox console)
        {
            string folder = m_exportFolder.Length > 0 ? m_exportFolder : Path.Combine(daltaRa.Common.daltaRaSpecialFolders.OutputFolder, "Export");
            Directory.CreateDirectory(folder);

            long fromTicks = 0, toTicks = DateTime.MaxValue.Ticks;
            if (dateTimePickerTo.Enabled)
            {
                fromTicks = dateTimePickerFrom.Value.Date.ToUniversalTime().Ticks;
                toTicks = dateTimePickerTo.Value.Date.AddDays(1).ToUniversalTime().Ticks;
            }

            int count = options.Count(o => o), done = 0;
            for (int i = 0; i < options.Length; i++)
            {
                if (!options[i]) continue;
                Enum_Options option = (Enum_Options)i;
                console.Text += "Exporting " + option + "..." + Environment.NewLine;
                string name = Path.Combine(folder, option.ToString());
                switch (option)
                {
                    case Enum_Options.AuditTrails:
                        // The audit trail keeps its timestamps as text (nvarchar), compared as text:
                        // a bound of another length than theirs finds none, so all dates take all.
                        var audits = dateTimePickerTo.Enabled ? m_auditService.GetFilteredAuditsByDateTickRange(fromTicks, toTicks) : m_auditService.GetAllAudits();
                        ExportArchiveAuditTrailsToPDFAndCSV(ref audits, folder, option.ToString());
                        break;
                    case Enum_Options.WorkflowReports:
                        var reports = m_reportsService.GetFilteredReportsByDateTickRange(fromTicks, toTicks);
                        ExportArchiveWFReportsToPDFAndCSV(ref reports, folder, option.ToString());
                        break;
                    case Enum_Options.Workflows:
                        Directory.CreateDirectory(name);
                        using (var unitOfWork = new DbUnitOfWork())
                        {
                            foreach (DbWorkflow workflow in unitOfWork.Workflows.GetAll())
                                File.WriteAllBytes(Path.Combine(name, workflow.FileInfo.Name), workflow.Data);
                        }
                        break;
                }
                progressBar.Value = progressBar.Minimum + (progressBar.Maximum - progressBar.Minimum) * ++done / Math.Max(count, 1);
                percentageLabel.Text = (100 * done / Math.Max(count, 1)) + "%";
            }
            m_exportPath = folder;
            console.Text += LOG.MakeEntry("Exported to: " + folder);
            if (!m_silent) ShowMessage?.Invoke("Export Completed\n\n" + folder, "OK");
        }

        /// <summary>
        /// Writes the workflow's XML to the export folder under its file name.
        /// </summary>
        public void ExportWorkflow(string workflowID)
        {
            try
            {
                using (var unitOfWork = new DbUnitOfWork())
                {
                    DbWorkflow workflow = unitOfWork.Workflows.GetSingle(workflowID);
                    string folder = m_exportFolder.Length > 0 ? m_exportFolder : Path.Combine(daltaRa.Common.daltaRaSpecialFolders.OutputFolder, "Export");
                    Directory.CreateDirectory(folder);
                    m_exportPath = Path.Combine(folder, workflow.FileInfo.Name);
                    File.WriteAllBytes(m_exportPath, workflow.Data);
                    m_auditService.ReportAction(AuditAction.Export, workflow.Name, EnumAuditEventLabel.EXPORT_WF.ToString(), workflow.Name);
                }
                if (!m_silent) ShowMessage?.Invoke("Workflow Exported\n\n" + m_exportPath, "OK");
            }
            catch (Exception e)
            {
                m_exceptionDetails = e.Message;
                if (!m_silent) ShowMessage?.Invoke("Export Error\n\n" + e.Message, "OK");
            }
        }

        public void ClearExceptionData()
        {
            m_exceptionDetails = "";
            Db_To_PDF.m_exceptionDetails = "";
        }

        /// <summary>
        /// Writes the records with a header row of their property names. On failure the message is
        /// kept in m_exceptionDetails and the exception is rethrown.
        /// </summary>
        public void ExportRecordsToCSV<T>(IEnumerable<T> recordsList, string pathAndFilename, CsvConfiguration config = null)
        {
            try
            {
                using (var writer = new StreamWriter(pathAndFilename))
                using (var csv = new CsvWriter(writer, config ?? new CsvConfiguration()))
                {
                    csv.WriteRecords(recordsList);
                }
                m_exceptionDetails = "";
                m_exportPath = pathAndFilename;
            }
            catch (Exception e)
            {
                m_exceptionDetails = e.Message;
                throw;
            }
        }

        /// <summary>
        /// Exports the audit events of the From day (or From to To days) to path\file.
        /// </summary>
        public void ExportMultiOrSingleAuditTrailToCSV(string path, string file, long fromTicks, long toTicks, bool isMultiDate)
        {
            var audits = GetAuditsOfDays(fromTicks, isMultiDate ? toTicks : fromTicks);
            ExportRecordsToCSV(m_auditService.Map(audits), Path.Combine(path, file));
            ReportExport(isMultiDate, fromTicks, toTicks, Path.Combine(path, file));
        }

        /// <summary>
        /// Exports the records of the days from fromTicks to toTicks into one PDF at path\file and
        /// returns the export log.
        /// </summary>
        public string ExportMultiOrSingleToPDF(Enum_Repo repo, string path, string file, long fromTicks, long toTicks, long endTicks, ref bool recordsWereRetrieved, bool clearLog = true)
        {
            if (clearLog) m_log = "";
            string pathAndFile = Path.Combine(path, Path.GetFileNameWithoutExtension(file));
            var pdf = new Db_To_PDF();
            long start = new DateTime(fromTicks).Date.ToUniversalTime().Ticks;
            long end = new DateTime(toTicks).Date.AddDays(1).ToUniversalTime().Ticks;

            if (repo == Enum_Repo.WorkflowReportsPDF)
            {
                var reports = m_reportsService.GetFilteredReportsByDateTickRange(start, end);
                recordsWereRetrieved = reports.Count > 0;
                if (recordsWereRetrieved) pdf.ExportReportEventRecordsToPDF(ref reports, pathAndFile, repo);
            }
            else
            {
                var audits = m_auditService.GetFilteredAuditsByDateTickRange(start, end);
                recordsWereRetrieved = audits.Count > 0;
                if (recordsWereRetrieved) pdf.ExportAuditRecordsToPDF(ref audits, pathAndFile, Enum_Repo.AuditTrail);
            }

            if (recordsWereRetrieved)
            {
                m_exportPath = pathAndFile + ".pdf";
                ReportExport(new DateTime(fromTicks).Date != new DateTime(toTicks).Date, fromTicks, toTicks, m_exportPath);
                m_log += LOG.MakeEntry("Exported to PDF: {" + m_exportPath + "}");
            }
            else m_log += LOG.MakeEntry("No entries found for the selected dates.");
            return m_log;
        }

        /// <summary>
        /// Writes the events of one workflow run to path\fileName.
        /// </summary>
        public void WriteReportEventsToPDF(string id, string path, string fileName)
        {
            new Db_To_PDF().Export(Enum_Repo.WorkflowReportsPDF, path, fileName, id: id);
            m_exportPath = Path.Combine(path, fileName);
        }

        /// <summary>
        /// Writes the archived report events to path\filename.pdf and path\filename.csv.
        /// </summary>
        public void ExportArchiveWFReportsToPDFAndCSV(ref List<DbWorkflowReportEvent> reports, string path, string filename)
        {
            string pathAndFile = Path.Combine(path, filename);
            if (reports.Count > 0) new Db_To_PDF().ExportReportEventRecordsToPDF(ref reports, pathAndFile + ".pdf", Enum_Repo.WorkflowReportsPDF);
            else File.Delete(pathAndFile + ".pdf");
            ExportRecordsToCSV(reports.Select(r => m_reportsService.Map(r)), pathAndFile + ".csv");
        }

        /// <summary>
        /// Writes the archived audit events to path\filename.pdf and path\filename.csv.
        /// </summary>
        public void ExportArchiveAuditTrailsToPDFAndCSV(ref List<DbAuditTrails> audits, string path, string filename)
        {
            string pathAndFile = Path.Combine(path, filename);
            if (audits.Count > 0) new Db_To_PDF().ExportAuditRecordsToPDF(ref audits, pathAndFile, Enum_Repo.AuditTrail);
            else File.Delete(pathAndFile + ".pdf");
            ExportRecordsToCSV(m_auditService.Map(audits), pathAndFile + ".csv");
        }

        public string GetExportPath()
        {
            return m_exportPath;
        }

        public string GetFileNameSeperator()
        {
            return FILE_NAME_SEPERATOR;
        }

        public string GetFileNameFromURL(string pathAndFileName)
        {
            return Path.GetFileName(pathAndFileName);
        }

        public string GetPathFromURL(string pathAndFileName)
        {
            return Get_Path_From_URL(pathAndFileName);
        }

        public static string Get_Path_From_URL(string pathAndFileName)
        {
            return Path.GetDirectoryName(pathAndFileName);
        }

        /// <summary>
        /// Copies sourceDir into destDir, leaving out entries named excludeA or excludeB. Returns a
        /// log line; a failure's line holds "Exception".
        /// </summary>
        public static string DirectoryCopy(string sourceDir, string destDir, bool copySubDirs, string excludeA, string excludeB)
        {
            try
            {
                var source = new DirectoryInfo(sourceDir);
                Directory.CreateDirectory(destDir);
                foreach (FileInfo file in source.GetFiles())
                {
                    if (file.Name == excludeA || file.Name == excludeB) continue;
                    // A link (such as a serial line's) is no file of the program or its data.
                    if ((file.Attributes & FileAttributes.ReparsePoint) != 0) continue;
                    file.CopyTo(Path.Combine(destDir, file.Name), true);
                }
                if (copySubDirs)
                {
                    foreach (DirectoryInfo dir in source.GetDirectories())
                    {
                        if (dir.Name == excludeA || dir.Name == excludeB) continue;
                        // A destination inside the source is not copied into itself.
                        if (Path.GetFullPath(destDir).StartsWith(dir.FullName + Path.DirectorySeparatorChar)) continue;
                        string result = DirectoryCopy(dir.FullName, Path.Combine(destDir, dir.Name), true, excludeA, excludeB);
                        if (result.Contains("Exception")) return result;
                    }
                }
                return "Copied: " + sourceDir + "  -To-  " + destDir;
            }
            catch (Exception e)
            {
                return "Copy Exception: " + sourceDir + "  -To-  " + destDir + ": " + e.Message;
            }
        }

        /// <summary>
        /// Zips the folder's contents into zipFile (replaced if present). Returns zipFile, or a
        /// text holding "Exception" on failure.
        /// </summary>
        public static string CompressFiles(string folder, string zipFile)
        {
            try
            {
                if (File.Exists(zipFile)) File.Delete(zipFile);
                ZipFile.CreateFromDirectory(folder, zipFile, CompressionLevel.Optimal, false);
                return zipFile;
            }
            catch (Exception e)
            {
                return "Compress Exception: " + folder + ": " + e.Message;
            }
        }

        /// <summary>
        /// Unzips zipFile into folder. Returns an empty string, or the error text.
        /// </summary>
        public static string ExtractFiles(string zipFile, string folder)
        {
            try
            {
                ZipFile.ExtractToDirectory(zipFile, folder);
                return "";
            }
            catch (Exception e)
            {
                return "Extract Exception: " + zipFile + ": " + e.Message;
            }
        }

        /// <summary>
        /// Audit events of the local days from fromTicks to toTicks, both days included.
        /// </summary>
        private List<DbAuditTrails> GetAuditsOfDays(long fromTicks, long toTicks)
        {
            return m_auditService.GetFilteredAuditsByDateTickRange(
                new DateTime(fromTicks).Date.ToUniversalTime().Ticks,
                new DateTime(toTicks).Date.AddDays(1).ToUniversalTime().Ticks);
        }

        private void ReportExport(bool isMultiDate, long fromTicks, long toTicks, string savedPath)
        {
            if (isMultiDate)
                m_auditService.ReportAction(AuditAction.Export, savedPath, EXPORT__MULTI_DATE, savedPath, new DateTime(fromTicks), new DateTime(toTicks));
            else
                m_auditService.ReportAction(AuditAction.Export, savedPath, EXPORT__SINGLE_DATE, savedPath, new DateTime(fromTicks));
        }
    }
}
