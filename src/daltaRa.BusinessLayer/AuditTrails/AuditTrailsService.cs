using daltaRa.Database;
using daltaRa.Common;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace daltaRa.BusinessLayer.AuditTrails
{
    /// <summary>
    /// Records audit events with descriptions read from the description table, and reads them back
    /// by date range, search phrase or action for review and export.
    /// </summary>
    public class AuditTrailsService:IAuditTrailsService
    {
        public DbUnitOfWorkAuditTrails m_dbUnitOfWorkAuditTrails;

        public AuditTrailsService()
        {
            //used to save the debug calls to the audit database
            if (!Common.SysDebug.methodPointerAdded)
            {
                // Removing before adding keeps this instance from being subscribed twice if the
                // flag was reset.
                Common.SysDebug.ReportAuditEventDebug -= ReportAuditEventDebug;
                Common.SysDebug.ReportAuditEventDebug += ReportAuditEventDebug;
                Common.SysDebug.methodPointerAdded = true;
            }
            // Each service instance opens its own unit of work; the handler attached above keeps
            // using the first instance's one.
            m_dbUnitOfWorkAuditTrails = new DbUnitOfWorkAuditTrails();
        }
        
        /// <summary>
        /// Used to save the debug calls to the audit database 
        /// </summary>
        public void ReportAuditEventDebug(string text)
        {
            // The debug text is passed as the only argument, so the stored WRITE_SYS_DEBUG_DATA
            // description needs exactly one placeholder or the mismatch message is stored instead.
            // "System" matches AuditAction.System, so the action check passes.
            ReportAction("System", "System Info", EnumAuditEventLabel.WRITE_SYS_DEBUG_DATA.ToString(), text);
        }

        /// <summary>
        /// Format the string, usuallay the string is the Audit Description
        /// </summary>
        public static string FormatAuditDescriptionString(string auditDescription, params object[] arguments)
        {
            string result;

            // This counts placeholder occurrences, not distinct indices: "{0} and {0}" counts 2
            // and needs two arguments even though only one is used.
            Regex pattern = new Regex("{[0-9]+}");
            if (pattern.Matches(auditDescription).Count == arguments.Count())
            {
                result = string.Format(auditDescription, arguments.ToArray());
            }
            else
            {
                // On a mismatch none of the arguments are kept, only the raw description.
                result = $"Number of arguments given doesn't match for the audit description: {auditDescription}";
            }

            // Descriptions are cut to 4000 characters, so the tail of a longer message is lost.
            if (result.Length > 4000) result = result.Remove(4000);

            return result;
        }

        /// <summary>
        /// Perform the repository action to save an audit event
        /// </summary>
        public void AddAuditEventToDB(string electronicRecord, string action, string description)
        {
            try
            {
                // The timestamp is stored as UTC ticks; GetDateTimeFromTicks turns it back into
                // local time for display.
                DbAuditTrails dbAuditTrail = new DbAuditTrails()
                {
                    TimeStamp = DateTime.Now.ToUniversalTime().Ticks,
                    UserName = ActiveSession.User.Username,
                    SoftwareVersion = AppGlobals.softwareVersionSemanticFormat,
                    SystemInfo = "Firmware version:[" + AppGlobals.firmwareVersion + "] Serial Number:[" + AppGlobals.serialNumber + "]",
                    Area = AppGlobals.ActiveForm?.Name ?? string.Empty,
                    ElectronicRecord = electronicRecord,
                    Action = action,
                    Description = description
                };
                m_dbUnitOfWorkAuditTrails.AuditTrails.Add(dbAuditTrail);

                // On a failed save the entity is removed and the save is tried once more with a
                // fresh timestamp.
                if (!m_dbUnitOfWorkAuditTrails.AuditTrails.SaveChanges())
                {
                    m_dbUnitOfWorkAuditTrails.AuditTrails.Delete(dbAuditTrail);
                    dbAuditTrail.TimeStamp = DateTime.Now.ToUniversalTime().Ticks;
                    m_dbUnitOfWorkAuditTrails.AuditTrails.Add(dbAuditTrail);
                    if (!m_dbUnitOfWorkAuditTrails.AuditTrails.SaveChanges())
                    {
                        m_dbUnitOfWorkAuditTrails.AuditTrails.Delete(dbAuditTrail);
                    }
                }
            }
            catch (Exception)
            {
                //one catch will ensure even if there are errors in recording the audit events to the DB no exceptions will be raised
            }
        }

        /// <summary>
        /// Removes all the audit events that are between the start and end dates from the total list of audit events (per quality this should be performed with a backup of the db that contains these audits)
        /// </summary>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        public void RemoveFilteredAudits(long startDate, long endDate)
        {
            // Deletes every audit in the range and commits at once; no backup is taken here.
            var fileredAuditTrails = m_dbUnitOfWorkAuditTrails.AuditTrails.GetAuditTrailsFilteredByDates(startDate, endDate);
            m_dbUnitOfWorkAuditTrails.AuditTrails.RemoveAuditTrailEvents(fileredAuditTrails);
            m_dbUnitOfWorkAuditTrails.AuditTrails.SaveChanges();
        }

        /// <summary>
        /// Returns a list of audit events that are saved between the start and end dates
        /// </summary>
        /// <param name="startDate"></param>
        /// <param name="endDate"></param>
        /// <returns></returns>
        public List<DbAuditTrails> GetFilteredAuditsByDateTickRange(long startDate, long endDate)
        {
            var fileredAuditTrails = m_dbUnitOfWorkAuditTrails.AuditTrails.GetAuditTrailsFilteredByDates(startDate, endDate);

            // Sorted oldest first, whereas GetFilteredAudits keeps the repository's order.
            return fileredAuditTrails.OrderBy(s => s.TimeStamp).ToList();
        }

        public List<DbAuditTrails> GetFilteredAudits(long startDateTicks, long endDateTicks)
        {
            return m_dbUnitOfWorkAuditTrails.AuditTrails.GetAuditTrailsFilteredByDates(startDateTicks, endDateTicks).ToList();
        }

        /// <summary>
        /// Builds an action list and a description pattern for each listed label. A label with no
        /// description row adds neither.
        /// </summary>
        public List<DbAuditTrails> GetRunAndInitDataFromAuditTrail()
        {
            List<string> s_auditActions = new List<string>();

            List<EnumAuditEventLabel> enumAuditEventLabels = new List<EnumAuditEventLabel>
            {
                EnumAuditEventLabel.START_WF,
                EnumAuditEventLabel.STOP_WF,
                EnumAuditEventLabel.WF_COMPLETION_SUCCESS,
                EnumAuditEventLabel.BUMPER_VOLTAGE,
                EnumAuditEventLabel.INIT_DATA,
                EnumAuditEventLabel.ACCESSORY_COMMS_ERROR_MINOR,
                EnumAuditEventLabel.ACCESSORY_COMMS_ERROR_MAJOR
            };

            List<string> s_auditDescriptionsRegex = new List<string>();

            foreach (EnumAuditEventLabel enumEvent in enumAuditEventLabels)
            {
                DbAuditTrailDescription auditEventDescription = m_dbUnitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(enumEvent.ToString());
                if (auditEventDescription != null)
                {
                    string eveAction = auditEventDescription.AuditAction;
                    if (eveAction != null)
                    {
                        // Actions are deduplicated because several labels can share one action;
                        // patterns are added once per label.
                        if (!s_auditActions.Contains(eveAction))
                        {
                            s_auditActions.Add(eveAction);
                        }
                    }
                    string eveAudDescRegex = GetDescriptionPattern(auditEventDescription.Description);

                    s_auditDescriptionsRegex.Add(eveAudDescRegex);
                }
            }

            return m_dbUnitOfWorkAuditTrails.AuditTrails.GetAuditEventsByActionsAndDescriptions(s_auditActions, s_auditDescriptionsRegex).ToList();
        }

        #region 0 As a DotNet Developer I want to convert an audit descriptions to a string with wild cards

        /// <summary>
        /// Converts a description string with {1} {2} etc to a string full of wild cards for each {} will replace it with a *  
        /// </summary>
        /// <param name="description"></param>
        /// <returns></returns>
        private string GetDescriptionPattern(string description)
        {
            // Example: "Tube {0} set to {1} ml" splits into "Tube ", " set to " and " ml", giving
            // "(?=.*Tube\ )(?=.*\ set\ to\ )(?=.*\ ml)". Lookaheads do not enforce the order of
            // the fragments. A description made only of placeholders gives an empty pattern.
            string pattern = @"\{\d+\}"; // Matches {1}, {2}, etc.

            // Find all matches of the pattern
            string[] matches = Regex.Matches(description, pattern).Cast<Match>().Select(m => m.Value).ToArray();

            // Split the description by the matches
            string[] parts = description.Split(matches, StringSplitOptions.RemoveEmptyEntries);

            // Build the regex pattern
            return string.Join("", parts.Select(sub => $"(?=.*{Regex.Escape(sub)})"));
        }

        #endregion

        /// <summary>
        /// The stored UTC ticks become a local, formatted string; the other fields are copied as
        /// they are.
        /// </summary>
        public IEnumerable<AuditEventReportObject> Map(IEnumerable<DbAuditTrails> auditEvents)
        {
            List<AuditEventReportObject> auditEventMaps = new List<AuditEventReportObject>();
            foreach (var auditEvent in auditEvents)
            {
                AuditEventReportObject auditEventMapped = new AuditEventReportObject
                {
                    TimeStamp = GetDateTimeFromTicks(auditEvent.TimeStamp),
                    UserName = auditEvent.UserName,
                    SoftwareVersion = auditEvent.SoftwareVersion,
                    SystemInfo = auditEvent.SystemInfo,
                    Area = auditEvent.Area,
                    ElectronicRecord = auditEvent.ElectronicRecord,
                    Action = auditEvent.Action,
                    Description = auditEvent.Description
                };
                auditEventMaps.Add(auditEventMapped);
            }

            return auditEventMaps;
        }

        /// <summary>
        /// Reading the first row tests that the table can be queried; any exception is kept for
        /// GetLastException.
        /// </summary>
        public bool AuditTrailsTableIntegrity()
        {
            try
            {
                m_dbUnitOfWorkAuditTrails.AuditTrails.First();
                return true;
            }
            catch (Exception e)
            {
                m_lastException = e;
                return false;
            }
        }

        public bool AuditTrailDescriptionsTableIntegrity()
        {
            try
            {
                m_dbUnitOfWorkAuditTrails.AuditTrailDescriptions.First();
                return true;
            }
            catch (Exception e)
            {
                m_lastException = e;
                return false;
            }

        }

        /// <summary>
        /// Static, so it holds the latest failure from any instance and either integrity check.
        /// </summary>
        private static Exception m_lastException;

        public Exception GetLastException()
        {
            return m_lastException;
        }
        #region 1 QA Engineer - Retrieve all audit events
        /// <summary>
        /// Returns a list of all the audit events
        /// </summary>
        /// <returns></returns>
        public List<DbAuditTrails> GetAllAudits()
        {
            return m_dbUnitOfWorkAuditTrails.AuditTrails.GetAll().OrderBy(s => s.TimeStamp).ToList();
        }
        #endregion

        #region 2 QA Engineer I want to retrieve all the audit events that contain a certain phrase string
        public List<DbAuditTrails> GetFilteredAuditsBySearchPhrase(long startDateTicks, long endDateTicks, string searchPhrase)
        {
            return m_dbUnitOfWorkAuditTrails.AuditTrails.GetAuditTrailsFilteredByDateAndSearchPhrase(startDateTicks, endDateTicks, searchPhrase).ToList();
        }
        #endregion

        /// <summary>
        /// Converts DateTime ticks value to formatted date string
        /// </summary>
        /// <param name="dateTimeInMilliseconds">The ticks</param>
        /// <returns></returns>
        public static string GetDateTimeFromTicks(long dateTimeInMilliseconds)
        {
            // Ticks are read as UTC and shown in local time, day first with a 12-hour clock, e.g.
            // "05/03/2024 02:07:09 PM".
            DateTime dateTime = new DateTime(dateTimeInMilliseconds, DateTimeKind.Utc);
            dateTime = dateTime.ToLocalTime();
            return dateTime.ToString("dd/MM/yyyy hh:mm:ss tt");
        }

        #region 4 Software Engineer

        /// <summary>
        /// Performs the main method that calls all other methods to perform an audit of at API level
        /// This is the most used method in the application managers will use this call to performs actions etc
        /// </summary>
        public void ReportAction(string auditActionType, string reportName, string auditDescriptionCode, params object[] arguments)
        {
            #region check that the reportAction method is being called correctly
            // Get all constant fields from AuditAction
            var auditActionTypes = typeof(AuditAction).GetFields(System.Reflection.BindingFlags.Public |
                System.Reflection.BindingFlags.Static |
                System.Reflection.BindingFlags.FlattenHierarchy);

            // Check if the given string exists in any of those constants
            bool auditActionExists = false;

            // The action must equal the value of a public string constant on AuditAction, such as
            // "Login"; any other value stores an error description instead.
            foreach (var actionField in auditActionTypes)
            {
                // IsLiteral without IsInitOnly selects const fields and leaves out static readonly
                // ones.
                if (actionField.FieldType == typeof(string) && actionField.IsLiteral && !actionField.IsInitOnly)
                {
                    string actionConstantValue = actionField.GetValue(null) as string;
                    if (auditActionType == actionConstantValue)
                    {
                        auditActionExists = true;
                        break;
                    }
                }

            }
            #endregion

            string strAuditDescription;
            try
            {
                // Get the description based on audit action and code
                if (auditActionExists)
                {
                    // Any exception here, including a missing description row or a failed
                    // string.Format, falls through to the error description below.
                    strAuditDescription = FormatAuditDescriptionString(
                        m_dbUnitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(auditDescriptionCode).Description,
                        arguments);
                }
                else
                {
                    // Errors are filed under "Audit Trail", but the caller's action type is still
                    // stored.
                    reportName = "Audit Trail";
                    strAuditDescription = "Error in reporting Audit Event: " + auditDescriptionCode;
                }
            }
            catch (Exception)
            {
                reportName = "Audit Trail";
                strAuditDescription = "Error in reporting Audit Event: " + auditDescriptionCode;
            }

            // Add the audit event to the database
            AddAuditEventToDB(reportName, auditActionType, strAuditDescription);
        }
        #endregion

        #region 3 This function will be used frequently in code to add an audit event record (easiest way to add audits with single call) - this one creates database calls per event
        /// <summary>
        /// This function will be used frequently in code to add an audit event record (easiest way to add audits with single call)
        /// </summary>
        /// <param name="electronicRecordName"></param>
        /// <param name="auditDescriptionID"></param>
        /// <param name="arguments"></param>
        public void AddAuditEvent(string electronicRecordName, string auditDescriptionID, params object[] arguments)
        {
            string strAuditDescription;
            string strAuditAction;

            //get the data from the database. 
            // this will create a database call
            try
            {
                // Here the action comes from the description row, not from the caller.
                var selectedDescription = m_dbUnitOfWorkAuditTrails.AuditTrailDescriptions.GetSingle(auditDescriptionID, true);
                strAuditDescription = FormatAuditDescriptionString(selectedDescription.Description, arguments);
                strAuditAction = selectedDescription.AuditAction;
            }
            catch (Exception)
            {
                //if there is no value found for the selected Audit Description
                electronicRecordName = "Audit Trail";
                strAuditDescription = "Error in reporting Audit Event: " + auditDescriptionID;
                // "Error" is not an AuditAction constant; this path does not check actions.
                strAuditAction = "Error";
            }

            AddAuditEventToDB(electronicRecordName, strAuditAction, strAuditDescription);
        }
        #endregion
        #region 6 Software Engineer Column Headers Used In Audit Trail Grid View
        /// <summary>
        /// The column order here is the order the audit grid shows. DataPropertyName must match a
        /// property name on the bound objects.
        /// </summary>
        public static List<AuditTrailColumnHeader> GetColumnHeaders()
        {
            return new List<AuditTrailColumnHeader>()
            {
                new AuditTrailColumnHeader
                {
                    Name = "Time Stamp",
                    DataPropertyName= "TimeStamp"
                },
                new AuditTrailColumnHeader
                {
                    Name = "Username",
                    DataPropertyName= "Username"
                },
                new AuditTrailColumnHeader
                {
                    Name = "Area",
                    DataPropertyName= "Area"
                },
                new AuditTrailColumnHeader
                {
                    Name = "Electronic Record",
                    DataPropertyName= "ElectronicRecord"
                },
                new AuditTrailColumnHeader
                {
                    Name = "Action",
                    DataPropertyName= "Action"
                },
                new AuditTrailColumnHeader
                {
                    Name = "Description",
                    DataPropertyName= "Description"
                },
                new AuditTrailColumnHeader
                {
                    Name = "Software Version",
                    DataPropertyName= "SoftwareVersion"
                },
                new AuditTrailColumnHeader
                {
                    Name = "System Info",
                    DataPropertyName= "SystemInfo"
                }
            };
        }
        #endregion

        #region 8  QA Engineer I want to export the audit trails to CSV for a selected date range
        /// <summary>
        ///     This method takes a DataGridView control as a parameter and exports its current data to a CSV file at a specified
        ///     path.
        ///     The method iterates over the rows and columns of the DataGridView, writes the data to a StringBuilder, and then
        ///     saves it as a CSV file. 
        ///     The method returns true if the export operation is successful and false otherwise.
        /// </summary>
        /// <param name="dataGridView">dataGridView  </param>
        public static bool ExportCurrentDataGridViewAsCSV(DataGridView dataGridView, string filePath)
        {
            // Any exception, including failing to write the file, returns false rather than
            // throwing.
            bool exportSuccessful = true;
            try
            {
                var sb = new StringBuilder();
                IEnumerable<DataGridViewColumn> columns = dataGridView.Columns.Cast<DataGridViewColumn>();
                // The header row comes first, with every value wrapped in double quotes.
                sb.AppendLine(string.Join(",", columns.Select(column => "\"" + column.HeaderText + "\"").ToArray()));

                foreach (DataGridViewRow row in dataGridView.Rows)
                {
                    IEnumerable<DataGridViewCell> cells = row.Cells.Cast<DataGridViewCell>();
                    // A null cell value becomes an empty quoted field.
                    sb.AppendLine(string.Join(",", cells.Select(cell => "\"" + cell.Value + "\"").ToArray()));
                }

                // StreamWriter with a path overwrites an existing file.
                using (var sw = new StreamWriter(filePath))
                {
                    sw.Write(sb.ToString());
                }
            }
            catch
            {
                exportSuccessful = false;
            }

            return exportSuccessful;
        }
        #endregion
    }
}
