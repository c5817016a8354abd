using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.Import;
using daltaRa.Common;
using daltaRa.Database;
using System;
using System.Data;
using System.Data.Common;
using System.Data.Linq;
using System.IO;

namespace daltaRa.Data
{
    /// <summary>
    /// Static holder for the audit trails database, its data context and unit of work; all members
    /// share one instance per process and are null until opened.
    /// </summary>
    public class AuditTrailsData
    {
        static daltaRaAuditTrailsDatabase m_auditTrailsDatabase = null;
        static DbDataContext            m_auditTrailsDataContext = null;
        static DbUnitOfWorkAuditTrails  m_unitOfWorkAuditTrails = null;

        public static DebugService debugService = new DebugService();

        /// <summary>
        /// CleanUpAfterTesting
        /// </summary>
        public static void CleanUpAfterTesting()
        {
            // UofW returns m_unitOfWorkAuditTrails, so the unit of work is disposed here and again
            // below; the fields are nulled so a later open starts fresh.
            UofW?.Dispose();
            m_auditTrailsDatabase?.Dispose();
            m_auditTrailsDatabase = null;
            m_auditTrailsDataContext?.Dispose();
            m_auditTrailsDataContext = null;
            m_unitOfWorkAuditTrails?.Dispose();
            m_unitOfWorkAuditTrails = null;
        }

        /// <summary>
        /// OpenDatabase
        /// </summary>
        public static void OpenDatabaseForTesting()
        {
            // Unlike OpenAuditTrailsDatabase, this does not create the database or import
            // descriptions; it assumes the database file already exists.
            m_auditTrailsDatabase = new daltaRaAuditTrailsDatabase();
            m_auditTrailsDataContext = new DbDataContext(m_auditTrailsDatabase.GetConnection());
            // The unit of work is given an empty name here.
            m_unitOfWorkAuditTrails = new DbUnitOfWorkAuditTrails("");
        }

        /// <summary>
        /// OpenAuditTrailsDatabase
        /// </summary>
        /// <returns></returns>
        public static bool OpenAuditTrailsDatabase()
        {
            try
            {
                // Only the first call does any work; once the database object exists, later calls
                // return true without checking the file again, even if the first check failed.
                if (m_auditTrailsDatabase == null)
                {
                    // The data context and unit of work are created once the database check
                    // succeeds.
                    m_auditTrailsDatabase = new daltaRaAuditTrailsDatabase();

                    // CreateDatabase if it doesn't already exist
                    // Leaves database connection open
                    if (CheckAuditTrailsDatabase() == "")
                    {
                        m_auditTrailsDataContext = new DbDataContext(m_auditTrailsDatabase.GetConnection());
                        m_unitOfWorkAuditTrails = new DbUnitOfWorkAuditTrails("");
                        return true;
                    }
                    else return false;
                }
            }
            catch (Exception e)  { Console.WriteLine(e); return false; }
            // Reached when the database was already set up, or never reached if the constructor
            // throws.
            return true;
        }

        /// <summary>
        /// CreateDatabase
        /// Note that the Db connecton is left open
        /// </summary>
        /// <returns></returns>
        public static string CreateDatabase()
        {
            // Requires m_auditTrailsDatabase to be set first, otherwise this throws before the try
            // block.
            DbConnection    dbConnection = m_auditTrailsDatabase.GetConnection();
            DbAuditTrailsBuilder    dbAuditTrailsBuilder = new DbAuditTrailsBuilder(dbConnection);
            string          errMsg = "";

            try
            {
                // If the database folder doesn't exist create it...
                if (!Directory.Exists(daltaRaSpecialFolders.AuditTrailsDatabaseFolder)) Directory.CreateDirectory(daltaRaSpecialFolders.AuditTrailsDatabaseFolder);

                // Writes the debug message only when the builder reports it made a new database;
                // an existing database is left as it is.
                if (dbAuditTrailsBuilder.CreateTheDatabase())
                {
                    debugService.WriteDebugInfo("A new database has been created.");
                }

                // Open Connection if it's not already
                if (dbConnection.State != ConnectionState.Open) dbConnection.Open();
            }
            catch (Exception e) { debugService.WriteDebugError(e); errMsg = e.Message; }

            // Empty string means success; otherwise it holds the message of the first exception
            // caught.
            return errMsg;
        }

        /// <summary>
        /// CheckTheDatabase()
        /// Checks to see if the Database exists, if not it will be created
        /// and the Audit Trail Descriptions will be imported.
        /// This will leave the Database connection open
        /// </summary>
        /// <returns></returns>
        public static string CheckAuditTrailsDatabase()
        {
            // If the database folder doesn't exist create it...
            if (!Directory.Exists(daltaRaSpecialFolders.AuditTrailsDatabaseFolder)) Directory.CreateDirectory(daltaRaSpecialFolders.AuditTrailsDatabaseFolder);

            // Requires m_auditTrailsDatabase; the folder is created before this, outside the try,
            // so a folder failure throws to the caller.
            DbConnection    dbConnection = m_auditTrailsDatabase.GetConnection();
            DbAuditTrailsBuilder    dbAuditTrailsBuilder = new DbAuditTrailsBuilder(dbConnection);
            string          errMsg = "";

            try
            {
                // The result is kept so the descriptions are imported only on first creation and
                // not on each start.
                bool    created = dbAuditTrailsBuilder.CreateTheDatabase();

                // Open Connection if it's not already
                if (dbConnection.State != ConnectionState.Open) dbConnection.Open();

                // The connection is opened before importing so the import can use it.
                if (created)
                {
                    // Import Audit Trial Descriptions...
                    new ImportServiceAuditTrails().ImportAuditTrailDescriptions();
                    debugService.WriteDebugInfo("A new Audit Trails database has been created.");
                }
            }
            catch (Exception e) { debugService.WriteDebugError(e); errMsg = e.Message; }

            return errMsg;
        }

        /// <summary>
        /// Audit Trails DataContext accessor method.
        /// </summary>
        public static DbDataContext AuditTrailsDataContext
        {
            get { return m_auditTrailsDataContext; }
        }

        public static daltaRaAuditTrailsDatabase Database()
        {
            return m_auditTrailsDatabase;
        }

        /// <summary>
        /// Audit Trails Unit of Work accessor method.
        /// </summary>
        public static DbUnitOfWorkAuditTrails UofW
        {
            get { return m_unitOfWorkAuditTrails; }
        }
    }
}
