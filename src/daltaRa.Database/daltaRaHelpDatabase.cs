/*
 * Locates the help database and hands out connections to it. A static flag shared by every
 * instance chooses a server connection by Name or a SQL Server Compact connection on FilePath.
 * Unlike the other database classes here, FilePath never consults the application mode and is
 * always built from Folder and Name. DatabaseExists probes through a short-lived data context, and
 * the static CompactDB rewrites a compact file in place.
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
    public class daltaRaHelpDatabase
    {
        /// <summary>
        /// Static, so one assignment switches every help database instance between server and file
        /// connections.
        /// </summary>
        private static bool m_usingSqlExpress;
        public string m_name = "daltaRaHelp";
        private string m_folder = string.Empty;

        public daltaRaHelpDatabase()
        {
            m_folder = daltaRaSpecialFolders.HelpDatabaseFolder;
        }

        public static bool UsingSqlExpress
        {
            get { return m_usingSqlExpress; }
            set { m_usingSqlExpress = value; }
        }

        public string Folder
        {
            get { return m_folder; }
            set { m_folder = value; }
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
                // Example: a folder of C:\help and the default name give C:\help\daltaRaHelp.sdf.
                return string.Format("{0}.sdf", Path.Combine(m_folder, m_name));
            }
        }

        #region IDisposable Members

        public void Dispose()
        {
        }

        #endregion Members

        #region Public methods

        /// <summary>
        /// Returns an opened connection that the caller must dispose.
        /// </summary>
        public DbConnection Open(string Language = "English")
        {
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
                // The context and connection are disposed in finally whether or not the existence
                // check throws.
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

        public DbConnection GetConnection()
        {
            // GetSqlCeConnection below skips this flag and always builds a compact file
            // connection.
            if (m_usingSqlExpress)
            {
                return DbConnectionHelper.GetExpressHelpConnection(Name);
            }
            else
            {
                return DbConnectionHelper.GetSqlCeHelpConnection(FilePath);
            }
        }

        public SqlCeConnection GetSqlCeConnection()
        {
            return DbConnectionHelper.GetSqlCeHelpConnection(FilePath);
        }

        /// <summary>
        /// Returns false when the file is missing, verification fails or an exception occurs during
        /// compaction.
        /// </summary>
        public static bool CompactDB(string filePath, string newPassword)
        {
            if (!File.Exists(filePath)) { return false; }
            // Only an empty string falls back to CommonSettings.DBKey.
            if (newPassword == string.Empty)
            {
                newPassword = CommonSettings.DBKey;
            }
            // Example: help.sdf compacts into help.zzz in the same folder; an existing .zzz file
            // is deleted so Compact can write it.
            var zfile = filePath.Replace(".sdf", ".zzz");
            if (File.Exists(zfile))
            {
                File.Delete(zfile);
            }
            // The source opens without a password, while the compacted copy is written with
            // newPassword.
            var engine = new SqlCeEngine(string.Format("Data Source={0}", filePath));
            try
            {
                engine.Compact(string.Format("Data Source={0};Password={1}", zfile, newPassword));

                if (!engine.Verify())
                    return false;

                // delete current db and replace with compacted one

                engine.Dispose();
                // Runs only after Verify passes and the engine has released the source file.
                File.Delete(filePath);
                File.Move(zfile, filePath);
            }
            catch
            {
                return false;
            }
            finally
            {
                // Covers the early return and exceptions, and repeats the dispose already done on
                // success.
                engine.Dispose();
            }
            return true;
        }
        #endregion
    }
}
