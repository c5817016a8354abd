/*
 * Holds one run-log database, its data context and its unit of work as shared static state.
 * OpenDatabase fills all three on its first call: it makes sure the reports folder exists, runs
 * CheckDatabase to build the schema and open the connection, then creates the context and unit of
 * work. CleanUpAfterTesting disposes them and sets them back to null. The accessors return null
 * until OpenDatabase has run.
 */
using daltaRa.BusinessLayer.AuditTrails;
using daltaRa.Common;
using daltaRa.Database;
using System;
using System.IO;

namespace daltaRa.Data
{
    public class WFData
    {
        public static AuditTrailsService auditTrailService = new AuditTrailsService();

        static daltaRaWFRunDatabase m_WFRunDatabase = null;
        static DbDataContext m_wfRunDataContext = null;
        static DbUnitOfWorkWFRun m_unitOfWorkWFRun = null;

        /// <summary>
        /// CleanUpAfterTesting
        /// </summary>
        public static void CleanUpAfterTesting()
        {
            UofW?.Dispose();
            m_WFRunDatabase?.Dispose();
            m_WFRunDatabase = null;
            m_wfRunDataContext?.Dispose();
            m_wfRunDataContext = null;
            m_unitOfWorkWFRun?.Dispose();
            m_unitOfWorkWFRun = null;
        }

        /// <summary>
        /// OpenDatabase
        /// </summary>
        /// <param name="name"></param>
        public static void OpenDatabase(string name = "")
        {
            try
            {
                if (!Directory.Exists(daltaRaSpecialFolders.wfReportsFolder))
                    Directory.CreateDirectory(daltaRaSpecialFolders.wfReportsFolder);

                // Once a data context exists, later calls do nothing, so a different name passed
                // later is ignored. For example, after OpenDatabase("A"), a call to
                // OpenDatabase("B") still leaves A in use.
                if (m_wfRunDataContext == null)
                {
                    // An empty name becomes "WFRunLog", and that one name is given to the
                    // database, to Open and to the unit of work.
                    if (name == string.Empty) name = "WFRunLog";
                    m_WFRunDatabase = new daltaRaWFRunDatabase();
                    m_WFRunDatabase.Name = name;
                    // CheckDatabase logs its own exceptions and does not rethrow them, so the
                    // context and unit of work are still created after it fails.
                    CheckDatabase();
                    m_wfRunDataContext = new DbDataContext(m_WFRunDatabase.Open(name));
                    m_unitOfWorkWFRun = new DbUnitOfWorkWFRun(m_WFRunDatabase, name);
                }
            }
            catch (Exception e) { Console.WriteLine(e); return; }
        }

        /// <summary>
        /// CheckTheDatabase
        /// Checks to see if the Database exists, or tries to create it
        /// </summary>
        private static void CheckDatabase()
        {
            var dbConnection = m_WFRunDatabase.GetConnection();
            var dbContext    = new DbDataContext(dbConnection);
            var dbBuilder    = new DbWFRunBuilder(dbConnection);

            try
            {
                // A true result is logged as a new database; either way, the connection is then
                // opened if it is not already.
                if (dbBuilder.CreateTheDatabase())
                {
                    SysDebug.WriteDebugInfo("A new database has been created.");
                }

                // Open Connection if it's not already
                if (dbConnection.State != System.Data.ConnectionState.Open) dbConnection.Open();
            }
            catch (Exception e) { SysDebug.WriteDebugError(e); }
        }

        /// <summary>
        /// DataContext maintenance reports accessor method
        /// </summary>
        public static DbDataContext DataContext
        {
            get { return m_wfRunDataContext; }
        }

        /// <summary>
        /// The Database accessor method
        /// </summary>
        public static daltaRaWFRunDatabase Database() { return m_WFRunDatabase; }

        /// <summary>
        /// System UofW accessor method.
        /// </summary>
        public static DbUnitOfWorkWFRun UofW
        {
            get { return m_unitOfWorkWFRun; }
        }
    }
}
