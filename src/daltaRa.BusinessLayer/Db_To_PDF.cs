/*
 * Exports either the report events of one workflow run or one local day of audit trail records to
 * a landscape PDF table using iTextSharp, then records the export in the audit trail. Export picks
 * the repository and calls ExportRecordsToPDF, which queries the matching service, rebuilds the
 * summary text, calls SaveToPDF and then logs an audit event. SaveToPDF copies the records into a
 * DataTable with fixed relative column widths and passes it to ExportDataTableToPDF, which writes
 * the title, the information box and the table. m_summary is instance state read by
 * MakeDocumentInformationSection, so it must be set before the PDF is written. Failures reach
 * callers as exceptions, and the static m_exceptionDetails keeps the last file-creation error
 * text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.IO;
using System.Collections;
using System.Data;
using System.Windows.Forms;
using System.Threading;

using iTextSharp.text;
using iTextSharp.text.pdf;

using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.BusinessLayer.WorkflowReports;
using daltaRa.Common;
using daltaRa.Database;
using daltaRa.Database.WorkflowReports;

using Font = iTextSharp.text.Font;



namespace daltaRa.BusinessLayer
{
    /// <summary>
    /// Builds the multi-line text shown in the information box at the top of each exported PDF.
    /// </summary>
    public static class PDFHelpers
    {
        public static string MakeSummary()
        {
            string wrkErr = "";
            Thread acctThread;

            // Clearing the cached culture data makes the date pattern and TimeZoneInfo.Local read
            // below reflect the current system settings instead of values cached earlier in the
            // process.
            Thread.CurrentThread.CurrentCulture.ClearCachedData();
            Thread.CurrentThread.CurrentUICulture.ClearCachedData();

            // The time zone text is built on a separate thread, and Join below blocks until that
            // thread ends, so wrkErr is assigned before the return statement reads it.
            acctThread = new Thread(() =>
            {
                wrkErr =
                TimeZoneInfo.Local.Id + " " + TimeZoneInfo.Local.DisplayName + " ~ Is Daylight Savings[" + (DateTime.Now.IsDaylightSavingTime() ? "YES" : "NO") + "]";
                return;
            });

            acctThread.Start();
            acctThread.Join();

            // The result has four lines separated by \n: the short date pattern, then the time
            // zone id, display name and daylight flag, then the export date as dd-MMM-yyyy, then
            // the session user name. MakeDocumentInformationSection splits it on \n.
            return "Date Format: " + System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern + 
                   "\nTime Zone: " + wrkErr +
                   "\nExported On: " + DateTime.Now.ToString("dd-MMM-yyyy") + "\nExported By: " + ((ActiveSession.User.Username.Length) > 0 ? (ActiveSession.User.Username) : "");
        }
    }

    /// <summary>
    /// Prefixes a message with a local timestamp and ends it with a newline, so several results can
    /// be joined into one log text. The timestamp has a two-digit day, a month abbreviation, the
    /// year, 24-hour time with milliseconds, and AM/PM.
    /// </summary>
    public static class LOG
    {
        public static string MakeEntry(string entryData)
        {
            var timestamp = DateTime.Now;
            timestamp = timestamp.ToLocalTime();

            return timestamp.ToString("dd/MMM/yyyy HH:mm:ss:fff tt") + "  " + entryData + Environment.NewLine;
        }
    }

    /// <summary>
    ///<para>1) Supports Audit Trails in addition to WorkflowReports.</para>
    ///<para></para>
    ///<para>2) Stores export operations into the Audit Trails</para>
    ///<para></para>
    ///<para>3) Method [ReportAuditEvent] supports reporting audit events.</para>
    ///<para></para>
    ///<para>4) Constants: [PART_FOLDER_NAME_WF_REPORT] & [PART_FOLDER_NAME_AUDIT_TRAIL].</para>
    /// </summary>
    public class Db_To_PDF
    {
        /// <summary>
        /// Prefixes for default export file names. MakeDefaultFilename appends a run id or a
        /// GetDate string to them.
        /// </summary>
        private const string PART_FOLDER_NAME_WF_REPORT = "daltaRa-EXPORT-WFReport-";
        private const string PART_FOLDER_NAME_AUDIT_TRAIL = "daltaRa-EXPORT-AuditTrail-";

        /// <summary>
        /// This field is static, so every Db_To_PDF instance shares its value.
        /// </summary>
        public static string m_lastSelectedPath = "";
        /// <summary>
        /// This field is static and shared by all instances. The constructor clears it, and
        /// ExportDataTableToPDF fills it with the file-creation error before rethrowing, so it
        /// holds the most recent such error.
        /// </summary>
        public static string m_exceptionDetails = "";

        public const string CANCELLED_EXPORT_MSG = "User Cancelled PDF Export.\n";

        /// <summary>
        /// ExportRecordsToPDF sets this to whether its query returned any rows. Export resets it to
        /// false first, so it stays false if the query throws.
        /// </summary>
        public bool m_recordsWereRetrieved = false;

        /// <summary>
        /// Index 0 is blank so that a month number from 1 to 12 maps straight to its abbreviation.
        /// </summary>
        private string[] m_months = {"","Jan","Feb","Mar","Apr","May","Jun","Jul","Aug","Sep","Oct","Nov","Dec"};

        /// <summary>
        /// Text for the information box. MakeDocumentInformationSection prints m_finalSummary
        /// instead whenever that field is non-empty.
        /// </summary>
        private string m_summary = "";
        private string m_finalSummary = "";

        private const string DEFAULT_PATH = @"C:/daltaRa";
        private const string SUMMARY_HEADER = "Document Information:\n";

        public string m_packagedContentsPath = DEFAULT_PATH;

        private readonly daltaRa.BusinessLayer.AuditTrails.IAuditTrailsService         m_auditService;
        private daltaRa.BusinessLayer.WorkflowReports.IWorkflowReportsService          m_reportsService;

        /// <summary>
        /// Each instance creates its own audit and report services. Constructing an instance also
        /// clears the shared m_exceptionDetails.
        /// </summary>
        public Db_To_PDF()
        {
            m_auditService = new daltaRa.BusinessLayer.AuditTrails.AuditTrailsService();
            m_reportsService = new daltaRa.BusinessLayer.WorkflowReports.WorkflowReportsService();

            m_exceptionDetails = "";
        }


        /// <summary>
        /// Passes the action type, report name, description code and format arguments unchanged to
        /// the audit trail service.
        /// </summary>
        public void ReportAuditEvent(string auditActionType, string reportName, string auditDescriptionCode, params object[] arguments)
        {
            m_auditService.ReportAction(auditActionType, reportName, auditDescriptionCode, arguments);
        }

        /// <summary>
        /// Only WorkflowReportsPDF and AuditTrail produce output; any other repository returns an
        /// empty string. The result is the ExportRecordsToPDF message behind a LOG timestamp.
        /// </summary>
        public string Export(ExportService.Enum_Repo repo, string path = "", string filename = "", 
                             long fromTicks = -1, long toTicks = -1, long endTicks = -1, bool isMultiDate = false, 
                             string id = "", string summary = "")
        {
            string result = "";

            // This summary lasts only until ExportRecordsToPDF finds records, at which point
            // PDFHelpers.MakeSummary replaces it.
            m_summary = summary;
            m_recordsWereRetrieved = false;

            if (repo == ExportService.Enum_Repo.WorkflowReportsPDF)
            {
                result += LOG.MakeEntry(ExportRecordsToPDF
                                          (
                                            path,
                                            filename,
                                            ExportService.Enum_Repo.WorkflowReportsPDF,
                                            id,
                                            isMultiDate
                                           ));
            }
            else if (repo == ExportService.Enum_Repo.AuditTrail)
            {
                result += LOG.MakeEntry(ExportRecordsToPDF
                                          (
                                             path,
                                             filename,
                                             ExportService.Enum_Repo.AuditTrail,
                                             id,
                                             isMultiDate
                                          ));
            }

            return result;
        }

        /// <summary>
        /// Writes a list that is already loaded. The name gets .pdf unless it already contains that
        /// text anywhere, no id is shown in the title, and no audit event is recorded.
        /// </summary>
        public void ExportReportEventRecordsToPDF(ref List<DbWorkflowReportEvent> wFReports, string pathAndFile, ExportService.Enum_Repo repo)
        {
            m_summary = PDFHelpers.MakeSummary();

            SaveToPDF<DbWorkflowReportEvent>(wFReports,
                                            ((pathAndFile.Contains(".pdf")) ? (pathAndFile) : (pathAndFile + ".pdf")),
                                            repo);
        }

        /// <summary>
        /// The .pdf extension is appended without checking, so the caller passes the name without
        /// an extension.
        /// </summary>
        public void ExportAuditRecordsToPDF(ref List<DbAuditTrails> audits, string pathAndFile, ExportService.Enum_Repo repo)
        {
            m_summary = PDFHelpers.MakeSummary();

            SaveToPDF<DbAuditTrails>(audits, pathAndFile + ".pdf", repo);
        }

        /// <summary>
        /// Retrieves the records of the indicated repository ('id' is a workflow run id, or the date ticks
        /// of the day for the Audit Trail), exports them to PDF and upon result stores audit trail information.
        /// </summary>
        public string ExportRecordsToPDF(string path, string filename,
                                       ExportService.Enum_Repo repo, string id, bool isMultiDate)
        {        
            IEnumerable<object>         pdfData = null;

            string                      reportName = "";

            string                      pdfResult  = "";

            // Determine start & end dates to query database -------- 
            try
            {
                switch (repo)
                {
                    case ExportService.Enum_Repo.WorkflowReportsPDF:
                        pdfData = m_reportsService.GetWorkflowReportEvents(id);

                        // Count() enumerates the query result. m_recordsWereRetrieved tells
                        // callers whether anything was found, even when this method returns the
                        // not-found message.
                        m_recordsWereRetrieved = (pdfData.Count() > 0);

                        reportName = id;
                        break;

                    case ExportService.Enum_Repo.AuditTrail:
                        // For the audit trail, id holds the DateTime ticks of any moment in the
                        // wanted day. A non-numeric id makes Convert.ToInt64 throw, and that
                        // exception is rethrown below.
                        var date = new DateTime(Convert.ToInt64(id));
                        // norm is local midnight at the start of the day and ceiling is 23:59:59
                        // plus one second, which is the next midnight. Both are converted to UTC,
                        // so the query covers exactly one local calendar day in UTC ticks.
                        var norm = new DateTime(date.Year, date.Month, date.Day, 0, 0, 0).ToUniversalTime();
                        var ceiling = new DateTime(date.Year, date.Month, date.Day, 23, 59, 59).AddSeconds(1).ToUniversalTime();

                        pdfData = m_auditService.GetFilteredAuditsByDateTickRange(norm.Ticks, ceiling.Ticks);

                        m_recordsWereRetrieved = (pdfData.Count() > 0);

                        // The long date text with its commas removed becomes the report name for
                        // the audit event.
                        reportName = date.Date.ToLongDateString().Replace(",","");
                        // id becomes the day in DD-Mon-YYYY form. GetDate reads the UTC ticks of
                        // norm back into local time, which lands on the same day. This text
                        // appears in the PDF title and in the not-found message.
                        id = GetDate(norm.Ticks, "-");
                        break;
                }
            } catch (Exception updateException)
            {
                // Query and parse errors go to the caller, and nothing below runs.
                throw (updateException);
            }
            // -------------------------------------------------------

            // There are records from the database -----------------------------
            if (pdfData.Count() > 0)
            {
                //---Put the summary to be shown on top of the pdf file ----
                    m_summary = PDFHelpers.MakeSummary();

                //---Ordinary Export ------------
                    pdfResult                    = SaveToPDF<object>(pdfData, 
                                                                     path.Replace(@"\", @"/") + @"/" + filename, 
                                                                     repo,
                                                                     id);

                //---Log export action to the data base -----------------------
                    ReportAuditEvent("Export Record", reportName, 
                                                      ExportService.EXPORT__NO_DATE, 
                                                      reportName);

            } else  
            {
                // With zero records nothing is written and no audit event is logged. For the audit
                // trail, id is already the formatted date at this point.
                return ("Entries for Date: " + id + " could not be found in Database!");
            }

            return (pdfResult);  
        }

        /// <summary>
        /// <para>Determines the type of audit notation query to use as indicated in the doc
        ///       of the indicated method.</para> 
        /// <returns>'daltaRa.BusinessLayer.AuditTrails.EnumAuditEventLabel'</returns>
        /// </summary>
        private AuditTrails.EnumAuditEventLabel GetAuditEventLabel(long fromTicks, long toTicks)
        {
            // An end of -1, or an end equal to the start, counts as a single-date export. For
            // example, fromTicks 100 and toTicks 100 give EXPORT_SINGLE_DATE, while toTicks 200
            // gives EXPORT_MULTIPLE_DATES.
            if ((toTicks == -1) || (fromTicks == toTicks))
                return ( AuditTrails.EnumAuditEventLabel.EXPORT_SINGLE_DATE );
            else return ( AuditTrails.EnumAuditEventLabel.EXPORT_MULTIPLE_DATES);
        }


        /// <summary>
        /// SaveToPDF method builds a table from the records of the indicated repository and writes it into a PDF file.
        /// </summary>
        /// <param name="recordsList">Records to be written.</param>
        /// <param name="pathAndFilename">PDF file to be written in.</param>
        /// <param name="repo">Repository the records come from.</param>
        /// <param name="id">Id shown in the title of the document.</param>
        private string SaveToPDF<T>(IEnumerable<T> recordsList, string pathAndFilename, 
            ExportService.Enum_Repo repo, string id = "")
        {
            string                         result = "";

            // ---------------- Workflow Reports --------------
            List<DbWorkflowReportEvent>    wts;

            DataTable                      tbl;
            float[]                        columnWidths;

            // Records arrive as IEnumerable<object>, so each branch casts them back to its
            // concrete type before filling the table.
            if (repo == ExportService.Enum_Repo.WorkflowReportsPDF)
            {
                wts = new List<DbWorkflowReportEvent>();

                // Work with parent ------
                for (var i = 0; i < recordsList.Count(); i++)
                {
                    var wt = (recordsList.ElementAt(i)) as DbWorkflowReportEvent;
                    wts.Add(wt);
                }

                tbl = MakeWorkflowReportsTable();


                for (int i = 0; i < wts.Count; ++i)
                {
                    // ToLocalTime treats the stored ticks as UTC, because their kind is
                    // Unspecified, and prints them in local time. The ten values follow the column
                    // order of MakeWorkflowReportsTable, and the two index values fill Int32
                    // columns.
                    tbl.Rows.Add(
                        (new DateTime(wts[i].TimeStamp)).ToLocalTime().ToString(),
                        wts[i].WorkflowStatus,
                        wts[i].WorkflowProcess,
                        wts[i].TaskGroupIndex,
                        wts[i].TaskIndex,
                        wts[i].TaskName,
                        wts[i].TaskProcedure,
                        wts[i].TaskProcedureAction,
                        wts[i].TaskProcedureActionElement,
                        wts[i].WorkflowReportEventDetails);
                }

                // The widths are relative: 8+7+9+5+5+10+10+10+18+18 = 100, so each number is a
                // share of the page width in percent. PdfPTable.SetWidths needs exactly one entry
                // per column.
                columnWidths                       = new float[tbl.Columns.Count];

                columnWidths[0]                    = 8;
                columnWidths[1]                    = 7;
                columnWidths[2]                    = 9;
                columnWidths[3]                    = 5;
                columnWidths[4]                    = 5;
                columnWidths[5]                    = 10;
                columnWidths[6]                    = 10;
                columnWidths[7]                    = 10;
                columnWidths[8]                    = 18;
                columnWidths[9]                    = 18;

                result = ExportDataTableToPDF(tbl, pathAndFilename, "Workflow Report", columnWidths, repo, id);
                // ExportDataTableToPDF reports failures by throwing, so an empty result here means
                // the file was written, and the success message is built.
                if (result.Length == 0)
                {
                    result += "Exported Workflow Report(s) to PDF: {" + pathAndFilename + "}" + ((id.Length > 0)?("  [ID:" + id + "]"):(""));
                }
            } else if (repo == ExportService.Enum_Repo.AuditTrail)
            {
                List<DbAuditTrails> audit = new List<DbAuditTrails>();

                // Work with parent ------
                for (var i = 0; i < recordsList.Count(); i++)
                {
                    var oneAduit = (recordsList.ElementAt(i)) as DbAuditTrails;
                    audit.Add(oneAduit);
                }

                tbl = MakeAuditTrailsTable();


                // Values are added by position, so the headers from
                // AuditTrailsService.GetColumnHeaders must list these eight fields in this order.
                for (int i = 0; i < audit.Count; ++i)
                {
                    tbl.Rows.Add(
                        (new DateTime(audit[i].TimeStamp)).ToLocalTime().ToString(),
                        audit[i].UserName,
                        audit[i].Area,
                        audit[i].ElectronicRecord,
                        audit[i].Action,
                        audit[i].Description,
                        audit[i].SoftwareVersion,
                        audit[i].SystemInfo
                        );
                }

                columnWidths                       = new float[tbl.Columns.Count];

                // These relative widths also sum to 100 (9+8+6+9+8+37+7+16), and Description gets
                // the widest share. The eight assignments need the table to have at least eight
                // columns.
                columnWidths[0]                    = 9;
                columnWidths[1]                    = 8;
                columnWidths[2]                    = 6;
                columnWidths[3]                    = 9;
                columnWidths[4]                    = 8;
                columnWidths[5]                    = 37;
                columnWidths[6]                    = 7;
                columnWidths[7]                    = 16;

                result = ExportDataTableToPDF(tbl, pathAndFilename, "Audit Trail", columnWidths, repo, id);
                if (result.Length == 0)
                {
                    result += "Exported Audit Trail to PDF: {" + pathAndFilename + "}" + ((id.Length > 0) ? ("  [ID:" + id + "]") : (""));
                }
            }

            return result;
        }

        /// <summary>
        /// The column names become the headings in the PDF table. The two index columns are typed
        /// Int32; all the other columns are strings.
        /// </summary>
        private DataTable MakeWorkflowReportsTable()
        {
            DataTable                               workflowTable;

            workflowTable                           = new DataTable();

            DataColumn dataColumn                   = new DataColumn("Time Stamp");
            dataColumn.DataType                     = typeof(System.String);
            DataColumn dataColumn2                  = new DataColumn("Workflow Status");
            dataColumn2.DataType                    = typeof(String);
            DataColumn dataColumn3                  = new DataColumn("Workflow Process");
            dataColumn3.DataType                    = typeof(String);
            DataColumn dataColumn4                  = new DataColumn("Task Group Index");
            dataColumn4.DataType                    = typeof(System.Int32);
            DataColumn dataColumn5                  = new DataColumn("Task Index");
            dataColumn5.DataType                    = typeof(System.Int32);
            DataColumn dataColumn6                  = new DataColumn("Task Name");
            dataColumn6.DataType                    = typeof(System.String);
            DataColumn dataColumn7                  = new DataColumn("Task Procedure");
            dataColumn7.DataType                    = typeof(System.String);
            DataColumn dataColumn8                  = new DataColumn("Task Procedure Action");
            dataColumn8.DataType                    = typeof(System.String);
            DataColumn dataColumn9                  = new DataColumn("Task Procedure Action Element");
            dataColumn9.DataType                    = typeof(System.String);
            DataColumn dataColumn10                 = new DataColumn("Workflow Report Event Details");
            dataColumn10.DataType                   = typeof(System.String);

            workflowTable.Columns.Add(dataColumn);
            workflowTable.Columns.Add(dataColumn2);
            workflowTable.Columns.Add(dataColumn3);
            workflowTable.Columns.Add(dataColumn4);
            workflowTable.Columns.Add(dataColumn5);
            workflowTable.Columns.Add(dataColumn6);
            workflowTable.Columns.Add(dataColumn7);
            workflowTable.Columns.Add(dataColumn8);
            workflowTable.Columns.Add(dataColumn9);
            workflowTable.Columns.Add(dataColumn10);

            return (workflowTable);
        }

        /// <summary>
        /// The headings come from AuditTrailsService.GetColumnHeaders. No column type is set, so
        /// DataTable stores each column as string.
        /// </summary>
        private DataTable MakeAuditTrailsTable()
        {
            DataTable                               auditTable;

            auditTable = new DataTable();

            var dataColumns = AuditTrailsService.GetColumnHeaders();

            foreach (var colHeader in dataColumns)
            {
                DataColumn dataCol    = new DataColumn(colHeader.Name);
                auditTable.Columns.Add(dataCol);
            }

            return (auditTable);
        }

        /// <summary>
        /// Writes the title, the information box and the table into a new file at pathAndFile.
        /// FileMode.Create replaces any file already there. The method returns an empty string once
        /// it finishes, and every failure is thrown.
        /// </summary>
        private string ExportDataTableToPDF(DataTable dt, string pathAndFile, string header, float[] columnWidths, ExportService.Enum_Repo repo, string id = "")
        {
            string result = "";
            
            try
            {
                // The page is A4 turned to landscape, with a 2-point margin on each side.
                Document document           = new Document(iTextSharp.text.PageSize.A4.Rotate(), 2f, 2f, 2f, 2f);
                PdfWriter writer;
                FileStream stream;

                try
                {
                    stream                  = new FileStream(pathAndFile, FileMode.Create);
                    writer                  = PdfWriter.GetInstance(document, stream);
                    document.Open();
                } catch (System.Exception e)
                {
                    // The error text is stored in the static m_exceptionDetails before the
                    // exception is rethrown, so callers can read the path and message after they
                    // catch it.
                    result                  += "Error Creating File: " + pathAndFile + Environment.NewLine;
                    result                  += e.Message.Replace(@"\", @"/") + Environment.NewLine;
                    m_exceptionDetails      = result;
                    throw (e);
                }

                Font titleFont = FontFactory.GetFont("Times-Roman", 12f, new BaseColor(Color.Blue));
                Font tableHeaderFont = FontFactory.GetFont("Times-Roman", 7f, new BaseColor(Color.Blue));
                Font tableFont = FontFactory.GetFont("Times-Roman", 7f, BaseColor.Black);

                // When an id is given, the title is the header plus " (id)" and a newline, for
                // example "Audit Trail (DD-Mon-YYYY)".
                Paragraph paragraph = new Paragraph(new Chunk(header + ((id.Length > 0) ? (" (" + id + ")" + Environment.NewLine) : ""), titleFont));
                paragraph.Alignment = Element.ALIGN_CENTER;
                paragraph.SpacingAfter = 14f;
                document.Add(paragraph);

                // The information box sits between the title and the table, and it appears only if
                // m_summary is non-empty.
                MakeDocumentInformationSection(ref document);

                // Creation of PDF table 
                PdfPTable table = new PdfPTable(dt.Columns.Count);
                // The widths array length must equal dt.Columns.Count, or SetWidths rejects it.
                table.SetWidths(columnWidths);
                table.WidthPercentage = 100;

                /// Add table headings
                foreach (DataColumn c in dt.Columns)
                {
                    PdfPCell cell    = new PdfPCell(new Phrase(c.ColumnName, tableHeaderFont));
                    cell.BackgroundColor = new BaseColor(Color.LightBlue);
                    table.AddCell(cell);
                }

                /// Process data from database into rows of datatable.
                foreach (DataRow rw in dt.Rows)
                {
                    for (int i = 0; i < dt.Columns.Count; i++)
                    {
                        // Column 8 of the workflow table, Task Procedure Action Element, is split
                        // on commas into one line per item.
                        if ((repo == ExportService.Enum_Repo.WorkflowReportsPDF) && (i == 8))
                        {
                            ChopAndAddToCellInTable(rw[i].ToString(), ref table, ref tableFont);
                        }
                        else
                        {
                            // PdfPTable starts a new row after every Columns.Count cells, so each
                            // data row must add exactly one cell per column to keep the grid
                            // aligned under the headings.
                            table.AddCell(new Phrase(rw[i].ToString(), tableFont));
                        }
                    }
                }

                // Finally add the table to the document
                document.Add(table);

                //---Close off this document ---------------------------
                document.Close();
                // The document is closed first so that the PDF output is complete before the file
                // stream is closed.
                stream.Close();
                document.Dispose();
                document                   = null;

            } catch (Exception ex)
            {
                // A "device is not ready" error is rethrown with the target path added to its
                // message. All other errors pass through unchanged.
                if (ex.Message.Contains("The device is not ready."))
                {
                    throw new Exception(ex.Message + Environment.NewLine + "Check the following path/file exists: " + pathAndFile);
                }

                throw (ex);
            }

            return (result);
        }

        /// <summary>
        /// Performs data chopping functionality so that long comma separated strings 
        /// are chopped up into lines to fit the assigned cell in the report table.
        /// </summary>
        private void ChopAndAddToCellInTable(string strToChop, ref PdfPTable table, ref Font font)
        {
            // For example, "A,B,C" gives three lines A, B and C in one cell, and a string without
            // commas gives one line. Spaces after commas are kept.
            string[] items = strToChop.Split(',');

            Paragraph paragraph = new Paragraph();
            paragraph.Font = font;

            for (var i = 0; i < items.Length; i++)
            {
                paragraph.Add(new Chunk(items[i] + Environment.NewLine, paragraph.Font));
            }

            // Exactly one cell is added, which keeps each row's cell count equal to the column
            // count.
            table.AddCell(paragraph);
        }

        /// <summary>
        /// The ticks are taken as UTC and converted to local time. The output is a two-digit day, a
        /// month abbreviation and the year, joined by seperator; for example, day 7 of month 3
        /// gives "07-Mar-" followed by the year. The month is passed as a string, so the 00 format
        /// has no effect on it.
        /// </summary>
        public string GetDate(long ticks, string seperator = "-")
        {
            var dt = new DateTime(ticks).ToLocalTime();
            return (String.Format("{0:00}{3}{1:00}{3}{2}", dt.Day, GetMonthAsString(dt.Month), dt.Year, seperator));
        }
 
        private string GetMonthAsString(int month)
        {
            // month must be between 1 and 12; index 0 holds an empty string.
            return (m_months[month]);
        }

        /// <summary>
        /// For workflow reports, a run id takes precedence; without one, the name uses a FROM and
        /// TO date pair for multi-date exports or the start date alone. For the audit trail, a
        /// single-date name reads id as ticks when id is given, so a non-numeric id throws.
        /// </summary>
        private string MakeDefaultFilename(ExportService.Enum_Repo repo,
                                          long fromTicks, long toTicks,
                                          bool isMultiDate, string id)
        {
            string filename = "";

            if (repo  == ExportService.Enum_Repo.WorkflowReportsPDF)
            {
                if (id.Length > 0)
                {
                    filename                = PART_FOLDER_NAME_WF_REPORT + id;
                } else
                {
                    if (isMultiDate)
                    {
                        filename            = "daltaRa-EXPORT-WFReport-FROM-" + GetDate(fromTicks);
                        filename            += "-TO-" + GetDate(toTicks);
                    } else
                    {
                        filename            = PART_FOLDER_NAME_WF_REPORT + GetDate(fromTicks);
                    }
                }
            } else if(repo == ExportService.Enum_Repo.AuditTrail)
            {
                if (isMultiDate)
                {
                    filename                = "daltaRa-EXPORT-AuditTrail-FROM-" + GetDate(fromTicks);
                    filename                += "-TO-" + GetDate(toTicks);
                } else
                {
                    filename                = PART_FOLDER_NAME_AUDIT_TRAIL + GetDate((id.Length > 0) ? Convert.ToInt64(id) : fromTicks);
                }
            }

            return (filename);
        }

        private void MakeDocumentInformationSection(ref Document doc)
        {
            // Nothing is drawn when m_summary is empty. Otherwise m_finalSummary, if it is set, is
            // printed instead of m_summary.
            if (m_summary.Length > 0)
            {
                string[] lines = (m_finalSummary.Length > 0) ? m_finalSummary.Split('\n') : m_summary.Split('\n');

                var chunk = new Chunk();
                chunk.Font = FontFactory.GetFont("Times-Roman", 9, BaseColor.Blue);

                // Blank lines, such as the one a trailing \n produces, are skipped, and each kept
                // line gets its own newline.
                for (var k = 0; k < (lines).Count(); k++)
                {
                    if (lines[k].Length > 0)
                    {
                        chunk.Append(lines[k] + '\n');
                    }
                }

                var cell                       = new PdfPCell();
                cell.UseAscender               = true;
                cell.UseDescender              = false;
                cell.AddElement(chunk);
                cell.Padding                   = 4f;
                // All four borders are on but drawn in white, so the box shows no visible frame.
                // It sits in a single-column table that is 80% of the page width and left aligned.
                cell.Border                    = PdfPCell.BOTTOM_BORDER | PdfPCell.TOP_BORDER | PdfPCell.LEFT_BORDER | PdfPCell.RIGHT_BORDER;
                cell.BorderColor               = BaseColor.White;
                cell.HorizontalAlignment       = iTextSharp.text.Element.ALIGN_LEFT;

                var table                      = new PdfPTable(1);
                table.AddCell(cell);
                table.SpacingAfter             = 10f;
                table.WidthPercentage          = 80f;
                table.HorizontalAlignment      = iTextSharp.text.Element.ALIGN_LEFT;

                doc.Add(table);
            }
        }

        /// <summary>
        /// Builds the audit entry for a date-based export. A multi-date export passes both dates;
        /// otherwise the entry uses the id when one is present, or else the start date. For any
        /// repository other than WorkflowReportsPDF, the report name stays empty.
        /// </summary>
        private void Report_Audit_Events(bool isMultiDate, long fromTicks, long toTicks, ExportService.Enum_Repo repo, string id = "")
        {
            string savedPath         = "";

            if (repo == ExportService.Enum_Repo.WorkflowReportsPDF)
            {
                savedPath            = "Workflow Reports" + ((id.Length > 0)?(" [ID:" + id + "]"):(""));
            }

           if (isMultiDate)
            {
                ReportAuditEvent("Export Record", savedPath,
                                 ExportService.EXPORT__MULTI_DATE, savedPath, new DateTime(fromTicks), new DateTime(toTicks));
            } else
            {
                ReportAuditEvent("Export Record", savedPath, 
                                 (id.Length > 0)?
                                    (ExportService.EXPORT__NO_DATE):
                                    (ExportService.EXPORT__SINGLE_DATE),
                                 savedPath, (id.Length > 0)?(id):(object)(new DateTime(fromTicks)));
            }
        }
    }
}
