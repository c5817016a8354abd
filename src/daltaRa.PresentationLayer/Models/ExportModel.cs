using daltaRa.ApplicationLayer.Export;
using daltaRa.BusinessLayer;

namespace daltaRa.PresentationLayer.Models
{
    /// <summary>
    /// Static facade over one shared export controller used for both CSV and PDF audit trail
    /// exports.
    /// </summary>
    public class ExportModel
    {
        #region Private Members

        /// <summary>
        /// The shared service is built with false and an empty string, and every export from this
        /// model goes through that one instance.
        /// </summary>
        private static readonly ExportController _exportController = new ExportController(new ExportService(false, ""));

        #endregion Private Members

        #region Public Methods
        /// <summary>
        /// Exports the Current Data to the File (If A file Is Specified Not Null).
        /// </summary>
        /// <param name="file">File Name</param>
        /// <returns>bool</returns>
        public static bool ExportCurrentDataToFile(string path, string file, long fromTicks, long toTicks, bool isMultiDate)
        {
            // Every exception is swallowed and reported only as false, so the caller never sees
            // why the CSV export failed.
            try
            {
                _exportController.ExportMultiOrSingleAuditTrailToCSV(path, file, fromTicks, toTicks, isMultiDate);
                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Exports the Current Data to PDF 
        /// </summary>
        /// <param name="path">Path</param>
        /// <param name="file">File</param>
        /// <param name="fromTicks">From Ticks</param>
        /// <param name="toTicks">To Ticks</param>
        /// <param name="endTicks">End Ticks</param>
        /// <returns>string</returns>
        public static string ExportToPDF(ExportService.Enum_Repo repo, string path, string file, long fromTicks, long toTicks, long endTicks, ref bool recordsWereRetrieved)
        {
            // Unlike the CSV export this call has no catch, so failures reach the caller;
            // recordsWereRetrieved is set by the controller.
            _exportController.ExportMultiOrSingleToPDF(repo, path, file, fromTicks, toTicks, endTicks, ref recordsWereRetrieved, true);
            // The path returned is whatever the controller holds after the export, not the path
            // and file passed in.
            return _exportController.GetExportPath();
        }

        public static string GetFileNameSeperator()
        {
            return _exportController.GetFileNameSeperator();
        }

        public static string GetPathFromURL(string pathAndFileName)
        {
            return _exportController.GetPathFromURL(pathAndFileName);
        }

        public static string GetFileNameFromURL(string pathAndFileName)
        {
            return _exportController.GetFileNameFromURL(pathAndFileName);
        }

        #endregion Public Methods
    }
}
