/*
 * Feeds a workflow run report viewer: it fetches a run's report events, defines the viewer's
 * columns, and exports a run's report to CSV or PDF. Both controllers come from the constructor
 * and are shared by every method. Each export first reads the run to build a default file name,
 * then shows a save dialog. On OK it writes the file and returns the chosen full path. On cancel
 * or on any exception it returns an empty string, so callers cannot tell the two apart. Failures
 * are shown in a popup first, and the exporter's exception data is cleared.
 */
using System;
using System.Collections.Generic;
using daltaRa.ApplicationLayer.Export;
using daltaRa.ApplicationLayer.WorkflowReports;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.CSPopup;
using daltaRa.Database;
using System.Windows.Forms;
using daltaRa.Common;
using System.IO;

namespace daltaRa.PresentationLayer.Models
{
    public class WorkflowReportModel
    {
        /// <summary>
        /// Both controllers are stored as given, with no null check; every method dereferences
        /// them.
        /// </summary>
        public WorkflowReportModel(WorkflowReportsController workflowReportsController, ExportController exportController)
        {
            _workflowReportsController = workflowReportsController;
            _exportController = exportController;
        }

        public IEnumerable<WorkflowReportEvent> GetWorkflowReportEvents(string workflowRunId)
        {
            return _workflowReportsController.GetWorkflowReportEvents(workflowRunId);
        }

        /// <summary>
        /// Builds a new list on each call; list order is the column display order, and
        /// DataPropertyName names the event property each column shows.
        /// </summary>
        public IEnumerable<WorkflowReportColumnHeader> GetColumnHeaders()
        {
            return new List<WorkflowReportColumnHeader>
            {
                new WorkflowReportColumnHeader {Name ="Time Stamp", DataPropertyName = "TimeStamp"},
                new WorkflowReportColumnHeader {Name ="Workflow Status", DataPropertyName = "WorkflowStatus"},
                new WorkflowReportColumnHeader {Name ="Workflow Process", DataPropertyName = "WorkflowProcess"},
                new WorkflowReportColumnHeader {Name ="TaskGroup Index", DataPropertyName = "TaskGroupIndex"},
                new WorkflowReportColumnHeader {Name ="Task Index", DataPropertyName = "TaskIndex"},
                new WorkflowReportColumnHeader {Name ="Task Name", DataPropertyName = "TaskName"},
                new WorkflowReportColumnHeader {Name ="Task Procedure", DataPropertyName = "TaskProcedure"},
                new WorkflowReportColumnHeader {Name ="Task Procedure Action", DataPropertyName = "TaskProcedureAction"},
                new WorkflowReportColumnHeader {Name ="Task Procedure Action Element", DataPropertyName = "TaskProcedureActionElement"},
                new WorkflowReportColumnHeader {Name ="Event Details", DataPropertyName = "WorkflowReportEventDetails"},//must always be the last column

            };
        }

        public string ExportWorkflowReportToCSV(string workflowRunId)
        {
            DbWorkflowRun workflowRun = _workflowReportsController.GetWorkflowRun(workflowRunId);

            // The dialog opens in the application's base root folder; with RestoreDirectory false,
            // the process current directory is not put back after the dialog closes.
            SaveFileDialog dlg = new SaveFileDialog();
            dlg.Filter = "CSV File (.csv)|*.csv";
            dlg.InitialDirectory = null;
            dlg.InitialDirectory = daltaRaSpecialFolders.BaseRootFolder;
            dlg.RestoreDirectory = false;            

            //set file name with respect to culture date time format, so that reserved file name characters are removed (e.g. replacing ':' char in English-US culture)
            var dateTimeStr = (new DateTime(workflowRun.EndTime >= workflowRun.StartTime ? workflowRun.EndTime : workflowRun.StartTime)).ToLocalTime().ToString().Replace('/', '-').Replace(':', '-');
            // The default name is the workflow name, "-Report-", then the local end time, or the
            // start time when the end time is earlier than the start. In a culture that prints
            // "M/d/yyyy h:mm:ss tt", this gives "Name-Report-M-d-yyyy h-mm-ss tt.csv".
            dlg.FileName = workflowRun.WorkflowName + "-Report-" + dateTimeStr + ".csv";

            if (dlg.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    // Events are fetched again at export time rather than reusing anything already
                    // loaded, and are written to the full path picked in the dialog.
                    var workflowReportEvents = _workflowReportsController.GetWorkflowReportEvents(workflowRunId);

                    _exportController.ExportRecordsToCSV(workflowReportEvents, dlg.FileName);

                }
                catch (Exception ex)
                {
                    // Returns the same empty string as a cancel once the popup has been shown.
                    return ManageException("Export To CSV", ex);
                }
            }
            else
                return "";
            // Reached only after a successful write; returns the full path the user chose.
            return dlg.FileName;
        }

        public string ExportWorkflowReportToPDF(string workflowRunId)
        {
            DbWorkflowRun workflowRun = _workflowReportsController.GetWorkflowRun(workflowRunId);

            var seperator = _exportController.GetFileNameSeperator();
            // Unlike the CSV name, this always uses EndTime, with no fallback to StartTime. The
            // parts day, month abbreviation, year, 24-hour hour, minute and second are joined by
            // the exporter's separator; with "_" it reads "dd_MMM_yyyy_HH_mm_ss".
            var dateTimeStr = (new DateTime(workflowRun.EndTime)).ToLocalTime().ToString("dd" + seperator + "MMM" + seperator + "yyyy" + seperator + "HH" + seperator + "mm" + seperator + "ss");

            SaveFileDialog dlg = new SaveFileDialog();
            dlg.Filter = "PDF File (.pdf)|*.pdf";
            dlg.InitialDirectory = null;
            dlg.InitialDirectory = daltaRaSpecialFolders.BaseRootFolder;
            dlg.RestoreDirectory = false;
            // Run ID, workflow name and time are joined by the same separator.
            dlg.FileName = workflowRun.WorkflowRunID + seperator + workflowRun.WorkflowName + seperator + dateTimeStr + ".pdf";

            if (dlg.ShowDialog() == DialogResult.OK)
            {
                try
                {
                    // The chosen full path is split back into folder and file name by the export
                    // controller. The PDF writer gets only the run ID, so it looks up the events
                    // itself.
                    _exportController.WriteReportEventsToPDF(workflowRunId, _exportController.GetPathFromURL(dlg.FileName), _exportController.GetFileNameFromURL(dlg.FileName));
                }
                catch (Exception ex)
                {
                    return ManageException("Export To PDF", ex);
                }
            }
            else
                return "";
            return dlg.FileName;
        }

        /// <summary>
        /// Shows the title, the exception message and any extra path-error hint in a popup, then
        /// clears the exporter's exception data. Always returns an empty string so callers can
        /// return its result directly.
        /// </summary>
        private string ManageException(string title, Exception ex)
        {
            string linebreak = System.Environment.NewLine;
            string extraInfo = CommonMethods.GetExtraInfoForPathErrors(ex.Message);
            Helpers.ShowPopup(title + " Problem Encountered." + linebreak + linebreak + "Error: " + ex.Message + linebreak +
                (extraInfo.Length > 0 ? extraInfo : ""), "OK", false, 0d);
            _exportController.ClearExceptionData();//clear the exception data to prevent future exceptions
            return "";
        }

        private readonly WorkflowReportsController _workflowReportsController;
        private readonly ExportController _exportController;
    }

    /// <summary>
    /// Pairs a column's header text with the name of the event property it shows; GetColumnHeaders
    /// builds the full set.
    /// </summary>
    public class WorkflowReportColumnHeader
    {
        public string Name { get; set; }
        public string DataPropertyName { get; set; }
    }
}
