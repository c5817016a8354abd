/*
 * Runs raw SQL text against three SQL Server Compact databases through a single static connection
 * field: the main daltaRa.sdf, the reports WFRunDataBase.sdf and the audit-trail database. Each
 * query method calls OpenDatabase, which disposes whatever connection the field holds and opens a
 * new one. The method then reads its results and calls CloseDatabase, which disposes the
 * connection and nulls the field. Because all calls share that field, they must not overlap:
 * opening for one call closes the connection another may still be reading from. Most methods catch
 * exceptions, log them through SysDebug and return a default value such as an empty list, 0 or -1.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlServerCe;
using System.Linq;
namespace daltaRa.Database
{
    public class DirectAccess
    {

        /// <summary>
        /// Connection string for the main daltaRa.sdf. Max Database Size is given in megabytes, and
        /// 4091 is the largest value SQL Server Compact accepts.
        /// </summary>
        static string SQL_CONNECTION_STR = "Data Source=" + System.IO.Path.Combine(Common.daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf") + ";" +
                                           "Max Database Size=" + 4091 + ";" +
                                           "LCID=1033;" +
                                           "Encrypt=False;" +
                                           "Password=\"#\"";

        /// <summary>
        /// Unlike the other two connection strings this one is public, so code outside this class
        /// can open the reports database with the same settings.
        /// </summary>
        public static string SQL_REPORTS_CONNECTION_STR = "Data Source=" + System.IO.Path.Combine(Common.daltaRaSpecialFolders.ProgramDataFolder, "Reports", "WFRunDataBase.sdf") + ";" +
                                           "Max Database Size=" + 4091 + ";" +
                                           "LCID=1033;" +
                                           "Encrypt=False;" +
                                           "Password=\"#\"";

        static string SQL_AUDIT_CONNECTION_STR = "Data Source=" + System.IO.Path.Combine(Common.daltaRaSpecialFolders.AuditTrailsDatabaseFolder, "daltaRaAuditTrails.sdf") + ";" +
                                                "Max Database Size=" + 4091 + ";" +
                                                "LCID=1033;" +
                                                "Encrypt=False;" +
                                                "Password=\"#\"";


        /// <summary>
        /// The one connection used by every method here. It is null between calls, and while a call
        /// runs it points at whichever database was opened last.
        /// </summary>
        public static SqlCeConnection m_dbConnection = null;


        public static List<DbAuditTrails> RunQuery_GetResultsAsListOfObjectsFromAuditTrails(string query)
        {

            List<DbAuditTrails> dbAuditTrails = new List<DbAuditTrails>();

            try
            {
                OpenDatabase(SQL_AUDIT_CONNECTION_STR);

                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                SqlCeDataReader reader = cmd.ExecuteReader();

                if (reader.FieldCount > 0)
                {
                    while (reader.Read())
                    {

                        // Columns are read by position, so the query must return timestamp, user
                        // name, software version, system info, area, electronic record, action and
                        // description as columns 0 to 7. A timestamp that Convert.ToInt64 rejects
                        // throws, which ends the loop and returns only the rows collected so far.
                        DbAuditTrails _dbAuditTrails = new DbAuditTrails();
                  
                        //start from the sequence Id value does not need to be passed
                        _dbAuditTrails.TimeStamp = Convert.ToInt64(reader[0]);
                        _dbAuditTrails.UserName = reader[1].ToString();
                        _dbAuditTrails.SoftwareVersion = reader[2].ToString();
                        _dbAuditTrails.SystemInfo = reader[3].ToString();
                        _dbAuditTrails.Area =reader[4].ToString();
                        _dbAuditTrails.ElectronicRecord = reader[5].ToString();
                        _dbAuditTrails.Action = reader[6].ToString();
                        _dbAuditTrails.Description = reader[7].ToString();
                        dbAuditTrails.Add(_dbAuditTrails);
                    }
                }
                CloseDatabase();
            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->RunQuery_GetResultsAsListOfObjectsFromAuditTrails(query) Failed: [query: " + query + "] -> " + ex.Message);
            }
            finally
            {
                // On success CloseDatabase has already run and nulled the field, so this call does
                // nothing; on failure it is the call that releases the connection.
                CloseDatabase();
            }


            return dbAuditTrails;
        }

        /// <summary>
        /// Runs the text through ExecuteReader and returns RecordsAffected, which for INSERT,
        /// UPDATE or DELETE is the number of rows changed. A failure is logged and returns 0, the
        /// same value as a statement that changed nothing.
        /// </summary>
        public static int RunUpdateQuery(string query)
        {
            int results = 0;

            try
            {
                OpenDatabase(SQL_CONNECTION_STR);

                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                DbDataReader reader = (DbDataReader)cmd.ExecuteReader();
                reader.Read();

                results = reader.RecordsAffected;
                CloseDatabase();
            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->RunUpdateQuery(query) Failed: [query: " + query + "] -> " + ex.Message);
            }
            finally
            {
                CloseDatabase();
            }

            return results;
        }

        /// <summary>
        /// Collects column 0 of every row as a string, with DBNull turned into an empty string by
        /// Convert.ToString; useWFRunDB switches the query to the reports database.
        /// </summary>
        public static List<String> GetResultsAsListOfString(string query, bool useWFRunDB = false)
        {
            List<String> resultsAsString = new List<String>();

            try
            {
                OpenDatabase((useWFRunDB) ? SQL_REPORTS_CONNECTION_STR : SQL_CONNECTION_STR);

                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                SqlCeDataReader reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    resultsAsString.Add(Convert.ToString(reader[0]));
                }

                CloseDatabase();
            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->GetResultsAsListOfString(query) Failed: [query: " + query + "] -> " + ex.Message);
            }
            finally
            {
                CloseDatabase();
            }


            return resultsAsString;
        }

        /// <summary>
        /// The table name is pasted into the SQL text, so it must be a bare table name such as
        /// "WorkflowRun". The method returns the count as the provider boxes it, or -1 when the
        /// query fails, so an error can be told apart from a real count of 0.
        /// </summary>
        public static object GetTableCount(string table, bool useReportsDB = false)
        {
            object result = null;
            string query = "Select Count(1) FROM " + table + ";";

            try
            {
                OpenDatabase((useReportsDB ? SQL_REPORTS_CONNECTION_STR : SQL_CONNECTION_STR));

                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                DbDataReader reader = (DbDataReader)cmd.ExecuteReader();
                reader.Read();
                result = reader[0];

                CloseDatabase();
            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->GetTableCount(table) Failed: [query: " + query + "] -> " + ex.Message);
            }
            finally
            {
                CloseDatabase();
            }


            if (result == null)
            {
                return (-1);
            }
            else
            {
                return result;
            }
        }

        /// <summary>
        /// Returns column 0 of the first row. If there is no row, reader[0] throws, and both that
        /// case and any other failure return -1 boxed as an int.
        /// </summary>
        public static object RunQuery(string query)
        {
            object result = null;

            try
            {
                OpenDatabase(SQL_CONNECTION_STR);
                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                DbDataReader reader = (DbDataReader)cmd.ExecuteReader();
                reader.Read();
                result = reader[0];

                CloseDatabase();
            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->RunQuery(query) Failed: [query: " + query + "] -> " + ex.Message);
            }
            finally
            {
                CloseDatabase();
            }

            if (result == null)
            {
                return (-1);
            }
            else
            {
                return result;
            }
        }

        /// <summary>
        /// Only the first row is read, with each of its columns added in order. An empty result
        /// makes reader[i] throw, which is logged and leaves the returned list empty.
        /// </summary>
        public static List<object> RunQuery_GetResultsAsListOfObjects(string query)
        {
            List<object> results = new List<object>();

            try
            {
                OpenDatabase(SQL_CONNECTION_STR);

                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                SqlCeDataReader reader = cmd.ExecuteReader();

                reader.Read();

                if (reader.FieldCount > 0)
                {
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        results.Add(reader[i]);
                    }
                }

                CloseDatabase();
            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->RunQuery_GetResultsAsListOfObjects(query) Failed: [query: " + query + "] -> " + ex.Message);
            }
            finally
            {
                CloseDatabase();
            }

            return results;

        }

        /// <summary>
        /// Uses the supplied table's own data context, not m_dbConnection, and returns rows whose
        /// Reference equals wfRunID exactly, unlike the prefix match in SelectReportData.
        /// </summary>
        public static List<DbWorkflowReport> RunQuery_GetResultsAsListOfWFRunObjects(string wfRunID, System.Data.Linq.Table<DbWorkflowReport> myTable)
        {
            List<DbWorkflowReport> DbWFreport = new List<DbWorkflowReport>();

            // This string is used only in the log message; the actual filter is the LINQ match
            // below.
            string query = "Select * From [WorkflowReports] Where Reference = '" + wfRunID + "';";


            try
            {
                DbWFreport = myTable.Where(t => t.Reference == wfRunID).ToList();

            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->RunQuery_GetResultsAsListOfWFRunObjects(query) Failed: [query: " + query + "] -> " + ex.Message);
            }


            return DbWFreport;

        }

        /// <summary>
        /// The first entry is the header line, followed by one quoted line per row; named columns
        /// are left out. No data rows returns null.
        /// </summary>
        public static List<string> GetRecordsInCSVFormat(string query, bool throwException = false, string[] columnExclusions = null, bool useReportsDB = false)
        {
            string lineData = "";
            string csvData = "";
            string theData = "";

            List<string> resultsAsCSV = new List<string>();
            // skipColumn holds the indexes of excluded columns. exclusionCounter records how many
            // slots have been filled, because names that are absent from the result leave trailing
            // slots unused.
            int[] skipColumn = new int[((columnExclusions != null) ? columnExclusions.Length : 0)];
            int exclusionCounter = 0;

            try
            {
                OpenDatabase((useReportsDB ? SQL_REPORTS_CONNECTION_STR : SQL_CONNECTION_STR));

                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;

                SqlCeDataReader reader = cmd.ExecuteReader();

                // The first Read moves to row one before the header is built. The do-while loop
                // below then writes that row before calling Read again, so no row is skipped.
                reader.Read();

                //All this to identify the columns in the database we need to skip (be excluded) when we don't have the table defined in the software
                if (skipColumn.Length > 0)
                {
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        for (int j = 0; j < columnExclusions.Length; j++)
                        {
                            // Names are compared case-sensitively with ==, and each match fills
                            // one slot. For example, exclusions {"ID"} against the columns Name,
                            // ID, Value give skipColumn {1} and exclusionCounter 1.
                            if (columnExclusions[j] == reader.GetName(i))
                            {
                                skipColumn[exclusionCounter++] = i;
                            }
                        }
                    }
                }

                //Get the headers of the columns only ones that we need
                //Note: only used for non-recursive columns if we need recursive we will need a switch here
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    if (SkipColumn(ref skipColumn, exclusionCounter, i) == false)
                    {

                        // The comma is left off only after the reader's final field, so the
                        // columns Name and Value give the header Name,Value.
                        if (i == reader.FieldCount - 1)
                        {
                            lineData += reader.GetName(i);
                        }
                        else
                        {
                            lineData += reader.GetName(i) + ",";
                        }
                    }

                }
                resultsAsCSV.Add(lineData);

                //Get data
                int lineCounter = 0;
                do
                {
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        if (SkipColumn(ref skipColumn, exclusionCounter, i) == false)
                        {

                            // Each value is wrapped in double quotes and DBNull becomes an empty
                            // string, so a row with Pump and 3 becomes "Pump","3".
                            theData = "\"" + reader[i].ToString() + "\"";

                            if (theData.Contains("List:"))
                            {
                                // A field containing the marker List: has its commas turned into
                                // pipes, so "List:a,b" becomes "List:a|b" and the list stays in
                                // one field for readers that split on commas.
                                theData = theData.Replace(",", "|");
                            }

                            if (i == reader.FieldCount - 1)
                            {
                                csvData += theData;
                            }
                            else
                            {
                                csvData += theData + ",";
                            }

                        }
                    }
                    resultsAsCSV.Add(csvData);
                    csvData = "";
                    lineCounter++;
                }
                while (reader.Read());

                // Only a result with no data rows returns null.
                if (lineCounter < 1)
                {
                    return null;
                }
                

            }
            catch (Exception ex)
            {
                Common.SysDebug.WriteException("DirectDB->GetRecordsInCSVFormat(query) Failed: [query: " + query + "] -> " + ex.Message);
                if (throwException)
                {
                    // When throwException is false, the lines added before the failure are
                    // returned instead.
                    throw ex;
                }
            }
            finally
            {
                CloseDatabase();
            }


            return resultsAsCSV;
        }

        /// <summary>
        /// Searches only the first exclusionCounter entries, because unfilled slots hold 0 and
        /// reading them would drop column 0.
        /// </summary>
        private static Boolean SkipColumn(ref int[] exclusions, int exclusionCounter, int columnIndex)
        {
            if (exclusionCounter > 0)
            {
                for (int i = 0; i < exclusionCounter; i++)
                {
                    if (columnIndex == exclusions[i])
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// The ClassID is bound as a parameter. An unknown class makes reader[0] throw on the empty
        /// result, and the empty catch turns that into false; a matching row whose ClassID is empty
        /// also gives false.
        /// </summary>
        public static Boolean RackClassExists(string rackClassID)
        {
            OpenDatabase(SQL_CONNECTION_STR);

            SqlCeCommand cmd = m_dbConnection.CreateCommand();
            cmd.CommandText = "SELECT ClassID FROM RackClasses WHERE ClassID = @ClassID;";
            cmd.Parameters.AddWithValue("@ClassID", rackClassID ?? string.Empty);

            Boolean result = false;

            try
            {
                DbDataReader reader = (DbDataReader)cmd.ExecuteReader();
                reader.Read();

                result = (reader[0].ToString().Length > 0) ? true : false;
            }
            catch
            {
            }

            CloseDatabase();

            return result;

        }

        /// <summary>
        /// Always replaces the shared connection: any existing one is closed, disposed and nulled
        /// on either branch, and then a connection for connectionString is opened. If Open throws,
        /// the exception reaches the caller and the field keeps the unopened connection.
        /// </summary>
        public static void OpenDatabase(string connectionString)
        {

            if (m_dbConnection != null)
            {
                m_dbConnection.Close();
                if (m_dbConnection.State.ToString().ToUpper().Contains("CLOSED") == true)
                {
                    m_dbConnection.Dispose();
                    m_dbConnection = null;
                }
                else
                {
                    m_dbConnection.Close();
                    m_dbConnection.Dispose();
                    m_dbConnection = null;
                }
            }

            m_dbConnection = new SqlCeConnection(connectionString);
            m_dbConnection.Open();
        }

        /// <summary>
        /// Does nothing when the field is already null, which is why callers can call it in both
        /// the try and the finally. Otherwise the connection is closed and disposed and the field
        /// is set to null, whichever branch runs.
        /// </summary>
        public static void CloseDatabase()
        {
            if (m_dbConnection != null)
            {
                m_dbConnection.Close();

                if (m_dbConnection.State.ToString().ToUpper().Contains("CLOSED") == true)
                {
                    m_dbConnection.Dispose();
                    m_dbConnection = null;
                    return;
                }
                else
                {
                    m_dbConnection.Close();
                    m_dbConnection.Dispose();
                    m_dbConnection = null;
                }
            }
        }

    }

}
