/*
 * Contract for exporting records, workflows and audit trails to CSV and PDF files, with
 * CsvConfiguration aliased to the CsvHelper configuration type.
 */
using CsvConfiguration = CsvHelper.Configuration.Configuration;
using System.Windows.Forms;

namespace daltaRa.BusinessLayer.Export
{
    public interface IExportService
    {
        /// <summary>
        /// Takes the options as a bool array, and the WinForms label, progress bar, date pickers
        /// and text box by ref.
        /// </summary>
        void Export(
            bool[] options,
            ref Label percentageLabel,
            ref ProgressBar progressBar,
            ref DateTimePicker dateTimePickerFrom,
            ref DateTimePicker dateTimePickerTo,
            ref TextBox console);

        void ExportWorkflow(string workflowID);

        void ClearExceptionData();

        /// <summary>
        /// Generic over the record type, so one method serves any record list; config defaults to
        /// null.
        /// </summary>
        void ExportRecordsToCSV<T>(
            System.Collections.Generic.IEnumerable<T> recordsList,
            string pathAndFilename,
            CsvConfiguration config = null);

        void ExportMultiOrSingleAuditTrailToCSV(string path, string file, long fromTicks, long toTicks, bool isMultiDate);

        /// <summary>
        /// recordsWereRetrieved is a ref parameter, so the call can set it for the caller alongside
        /// the returned string; clearLog defaults to true.
        /// </summary>
        string ExportMultiOrSingleToPDF(ExportService.Enum_Repo repo, string path, string file, long fromTicks, long toTicks, long endTicks, ref bool recordsWereRetrieved, bool clearLog =true);

        void WriteReportEventsToPDF(string id, string path, string fileName);

        string GetExportPath();

        string GetFileNameSeperator();
        string GetFileNameFromURL(string pathAndFileName);
        string GetPathFromURL(string pathAndFileName);
    }
}
