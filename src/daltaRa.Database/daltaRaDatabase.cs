/*
 * Locates the main database and hands out connections to it. A static flag shared by every
 * instance picks between a server connection looked up by Name and a SQL Server Compact connection
 * opened on FilePath. FilePath is worked out on each read, from App settings when an application
 * mode is set and from Folder and Name otherwise. DatabaseExists probes through a short-lived data
 * context. The static CompactDB compacts a file into a sibling copy, verifies it and swaps it into
 * place.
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
    public class daltaRaDatabase
    {
        /// <summary>
        /// Shared by all instances, so switching to a server connection affects every
        /// daltaRaDatabase object, not just one.
        /// </summary>
        private static bool m_usingSqlExpress;
        /// <summary>
        /// Default name used by the parameterless constructor.
        /// </summary>
        private string m_name = "daltaRa";
        private string m_folder = string.Empty;

        public daltaRaDatabase()
        {
            m_folder = daltaRaSpecialFolders.DatabaseFolder;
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
                // When an application mode is set, App's path and name win over Folder and Name,
                // including values passed to the two-argument constructor.
                if (App.Mode.Length > 0)
                {
                    return string.Format("{0}.sdf", Path.Combine(App.daltaRa_db_path, App.daltaRa_db_name));
                }
                else
                {
                    // Example: a folder of C:\data and the default name give C:\data\daltaRa.sdf.
                    return string.Format("{0}.sdf", Path.Combine(m_folder, m_name));
                }
            }
        }

        #region Constructor

        /// <summary>
        /// Takes the folder and name as given instead of the special database folder and default
        /// name.
        /// </summary>
        public daltaRaDatabase(string databaseFolder, string databaseName)
        {
            m_folder = databaseFolder;
            m_name = databaseName;
        }
        #endregion

        #region Public methods

        /// <summary>
        /// The caller receives an open connection and is responsible for disposing it.
        /// </summary>
        public DbConnection Open()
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
                // A fresh connection is made for the check and disposed in finally, so the probe
                // never keeps a connection open.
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
            // Only this method honours the flag; GetSqlCeConnection always returns a compact file
            // connection built from FilePath.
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
            // An empty password is replaced with CommonSettings.DBKey before compacting.
            if (newPassword == string.Empty)
            {
                newPassword = CommonSettings.DBKey;
            }
            // Example: D:\db\daltaRa.sdf compacts into D:\db\daltaRa.zzz, and any leftover .zzz
            // file is deleted first.
            var zfile = filePath.Replace(".sdf", ".zzz");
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
                // The original is deleted only after Verify succeeds, so a failed verification
                // leaves the source file untouched.
                File.Delete(filePath);
                File.Move(zfile, filePath);
            }
            catch
            {
                return false;
            }
            finally
            {
                // Also reached after the explicit dispose on success and after the early return
                // from Verify.
                engine.Dispose();
            }
            return true;
        }
        #endregion
    }
}
