/*
 * Runs one SQL query against a SQL Server Compact database file and returns the first column of
 * the first row. Each call opens a new connection in a shared static field and closes it again.
 * Failures are caught and described in a public static string rather than thrown.
 */
using System.Data.SqlServerCe;

namespace zaltaDor
{
    public static class DirectDB
    {
        /// <summary>
        /// Cleared at the start of each RunQuery and set only on failure, so callers check it to
        /// tell an error from a null result.
        /// </summary>
        public static string err_str = "";
        private static string SQL_CONNECTION_STR = "Data Source=" + System.IO.Path.Combine(daltaRa.Common.daltaRaSpecialFolders.DatabaseFolder, "daltaRa.sdf") + @";Max Database Size=4091;LCID=1033;Encrypt=False;Password=""#""";
        private static SqlCeConnection m_dbConnection = null;

        public static object RunQuery(string query)
        {
            object val = null;
            err_str = "";
            try
            {
                OpenDatabase();
                SqlCeCommand cmd = m_dbConnection.CreateCommand();
                cmd.CommandText = query;
                var rdr = cmd.ExecuteReader();
                // The return of Read is not checked: with no rows, reading the first column
                // throws, and the catch leaves val null.
                rdr.Read();
                val = rdr[0];
                CloseDatabase();
            }
            catch (System.Exception ex)
            {
                err_str = "DirectDB->GetVal(query) Failed: [query: " + query + "] -> " + ex.Message;
            }
            finally
            {
                // Runs even after the close above, since CloseDatabase does nothing once the field
                // is null.
                CloseDatabase();
            }
            return val;
        }

        static void OpenDatabase()
        {
            // A connection left over from an earlier call is disposed before being replaced.
            if (m_dbConnection != null)
            {
                m_dbConnection.Close();
                if (m_dbConnection.State.ToString().ToUpper().Contains("CLOSED"))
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

            m_dbConnection = new SqlCeConnection(SQL_CONNECTION_STR);
            m_dbConnection.Open();
        }

        static void CloseDatabase()
        {
            if (m_dbConnection != null)
            {
                m_dbConnection.Close();
                if (m_dbConnection.State.ToString().ToUpper().Contains("CLOSED"))
                {
                    m_dbConnection.Dispose();
                    m_dbConnection = null;
                    return;
                }
                m_dbConnection.Close();
                m_dbConnection.Dispose();
                m_dbConnection = null;
            }
        }
    }
}
