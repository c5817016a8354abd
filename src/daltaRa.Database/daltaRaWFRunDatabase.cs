/*
 * Locates one workflow run database among many and hands out connections to it. A static flag
 * shared by every instance selects a server connection by Name or a SQL Server Compact connection
 * on FilePath. Open records the run name before connecting, so later GetConnection and
 * DatabaseExists calls use the last name opened. CompactDB rewrites a compact file through a
 * sibling copy and swaps it in after verification.
 */
using System.Data.Common;
using System.Data.SqlServerCe;
using System.Data.SqlClient;
using System.Data.Linq;
using System.IO;
using System;
using daltaRa.Common;

namespace daltaRa.Database
{
    public class daltaRaWFRunDatabase
    {
        /// <summary>
        /// Shared by all instances, so one assignment switches every run database object between
        /// server and file connections.
        /// </summary>
        private static bool m_usingSqlExpress;

        /// <summary>
        /// Starts as the workflow reports folder and can be replaced through WFRunDataFolder.
        /// </summary>
        private string m_wfRunDataFolder = daltaRaSpecialFolders.wfReportsFolder;
        /// <summary>
        /// Empty until Open or the Name setter assigns a run name.
        /// </summary>
        public string m_name = string.Empty;

        public daltaRaWFRunDatabase()
        {
        }

        public static bool UsingSqlExpress
        {
            get { return m_usingSqlExpress; }
            set { m_usingSqlExpress = value; }
        }

        public string WFRunDataFolder
        {
            get { return m_wfRunDataFolder; }
            set { m_wfRunDataFolder = value; }
        }

        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        public string FilePath
        {
            get
            {
                // A non-empty application mode uses App's path and name and ignores both
                // WFRunDataFolder and Name.
                if (App.Mode.Length > 0)
                {
                    return string.Format("{0}.sdf", Path.Combine(App.wfRun_db_path, App.wfRun_db_name));
                }
                else
                {
                    return string.Format("{0}.sdf", Path.Combine(m_wfRunDataFolder, Name));
                }
            }
        }
        #region IDisposable Members

        public void Dispose()
        {
        }

        #endregion

        #region Public methods

        /// <summary>
        /// Stores the name on the instance first, so the connection and any later path lookups
        /// point to this run; the caller must dispose the opened connection.
        /// </summary>
        public DbConnection Open(string name)
        {
            m_name = name;
            var connection = GetConnection();
            connection.Open();
            return connection;
        }

        #endregion

        public bool DatabaseExists()
        {
            var exists = false;
            DbDataContext ctx = null;
            DbConnection connection = null;

            try
            {
                // The connection and context are disposed in finally, so a failed check does not
                // leave them open.
                connection = GetConnection();
                ctx = new DbDataContext(connection);
                exists = ctx.DatabaseExists();
            }
            finally
            {
                if (ctx != null)
                {
                    ctx.Dispose();
                    ctx = null;
                }

                if (connection != null)
                {
                    connection.Dispose();
                    connection = null;
                }
            }
            return exists;
        }

        #region Connections

        public System.Data.Common.DbConnection GetConnection()
        {
            // Only this method honours the flag; GetSqlCeConnection always builds a compact file
            // connection from FilePath.
            if (m_usingSqlExpress)
            {
                return DbConnectionHelper.GetExpressConnection(Name);
            }
            else
            {
                return DbConnectionHelper.GetSqlCeConnection(FilePath);
            }
        }

        public System.Data.SqlServerCe.SqlCeConnection GetSqlCeConnection()
        {
            return DbConnectionHelper.GetSqlCeConnection(FilePath);
        }

        /// <summary>
        /// Returns false when the file is missing, verification fails or any exception occurs
        /// during compaction.
        /// </summary>
        public static bool CompactDB(string filePath, string newPassword)
        {
            if (!File.Exists(filePath)) { return false; }
            // Only an empty password is replaced with CommonSettings.DBKey.
            if (newPassword == string.Empty)
            {
                newPassword = CommonSettings.DBKey;
            }
            // Appends the suffix instead of replacing the extension: run1.sdf compacts into
            // run1.sdf.zzz, and any leftover copy is deleted first.
            var zfile = filePath + ".zzz";
            if (File.Exists(zfile))
            {
                File.Delete(zfile);
            }

            // The source is opened without a password, and the compacted copy is written with
            // newPassword.
            var engine = new SqlCeEngine(string.Format("Data Source={0}", filePath));
            try
            {
                engine.Compact(string.Format("Data Source={0};Password={1}", zfile, newPassword));

                if (!engine.Verify())
                    return false;

                // delete current db and replace with compacted one
               
                engine.Dispose();
                // Reached only after Verify succeeds and the engine has released the source, which
                // is then replaced by the compacted copy.
                File.Delete(filePath);
                File.Move(zfile, filePath);  
            }
            catch
            {
                return false;
            }
            finally
            {
                // Also runs after the early return from Verify and after the explicit dispose on
                // success.
                engine.Dispose();
            }
            return true;
        }
        #endregion
    }
}
