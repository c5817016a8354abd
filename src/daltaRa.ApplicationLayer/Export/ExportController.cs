/*
 * Connects the UI to an injected IExportService for exporting records, workflows, audit trails and
 * reports to CSV or PDF, and for splitting export paths and file names. Before the two interactive
 * exports it hooks its own ShowMessage into the static ExportService.ShowMessage delegate, so the
 * service can raise popups through CSPopup. That hook is static and shared by every instance, so
 * the first controller to attach remains the handler for all later exports.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.Export;
using daltaRa.CSPopup;

namespace daltaRa.ApplicationLayer.Export
{
    public class ExportController
    {
        private readonly IExportService _exportService;

        public ExportController(IExportService exportService)
        {
            _exportService = exportService;
        }

        public void Export(bool[] options, ref Label percentageLabel, ref ProgressBar progressBar, ref DateTimePicker dateTimePickerFrom, ref DateTimePicker dateTimePickerTo, ref TextBox console)
        {
            // Attaching first means any message raised during this export already has a popup
            // handler. The controls go by ref, so the service works on, and may replace, the
            // caller's own controls.
            AttachShowMessage();
            _exportService.Export(options, ref percentageLabel, ref progressBar, ref dateTimePickerFrom, ref dateTimePickerTo, ref console);
        }

        public void ExportWorkflow(string workflowID)
        {
            AttachShowMessage();
            _exportService.ExportWorkflow(workflowID);
        }

        /// <summary>
        /// The null check keeps the handler from being added more than once across repeated
        /// exports; once any controller has attached, later ones leave the delegate alone.
        /// </summary>
        private void AttachShowMessage()
        {
            if (ExportService.ShowMessage == null)
            {
                ExportService.ShowMessage += new ExportService.MethodPointer(ShowMessage);
            }
        }

        /// <summary>
        /// Delegate target: shows msg with the given buttons through CSPopup, passing false and 0
        /// as the last two arguments, and returns the popup's string result to the service.
        /// </summary>
        public string ShowMessage(string msg, string buttons)
        {
            return Helpers.ShowPopup(msg, buttons, false, 0d);
        }

        public void ClearExceptionData()
        {
            _exportService.ClearExceptionData();
        }

        public void ExportRecordsToCSV<T>(IEnumerable<T> recordsList, string pathAndFilename)
        {
            // Passes null as the service's third argument, so this wrapper offers only the records
            // and a target path.
            _exportService.ExportRecordsToCSV<T>(recordsList, pathAndFilename, null);
        }

        /// <summary>
        /// recordsWereRetrieved is passed by ref, so whatever the service sets reaches the caller;
        /// clearLog defaults to true.
        /// </summary>
        public string ExportMultiOrSingleToPDF(ExportService.Enum_Repo repo, string path, string file, long fromTicks, long toTicks, long endTicks, ref bool recordsWereRetrieved, bool clearLog = true)
        {
            return _exportService.ExportMultiOrSingleToPDF(repo, path, file, fromTicks, toTicks, endTicks, ref recordsWereRetrieved, clearLog);
        }

        public void WriteReportEventsToPDF(string id, string path, string fileName)
        {
            _exportService.WriteReportEventsToPDF(id, path, fileName);
        }

        public void ExportMultiOrSingleAuditTrailToCSV(string path, string file, long fromTicks, long toTicks, bool isMultiDate)
        {
            _exportService.ExportMultiOrSingleAuditTrailToCSV(path, file, fromTicks, toTicks, isMultiDate);
        }

        public string GetExportPath()
        {
            return _exportService.GetExportPath();
        }

        public string GetFileNameSeperator()
        {
            return _exportService.GetFileNameSeperator();
        }

        public string GetFileNameFromURL(string pathAndFileName)
        {
            return _exportService.GetFileNameFromURL(pathAndFileName);
        }

        public string GetPathFromURL(string pathAndFileName)
        {
            return _exportService.GetPathFromURL(pathAndFileName);
        }
    }
}
