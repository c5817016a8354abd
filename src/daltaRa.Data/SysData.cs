using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.Import;
using daltaRa.Common;
using daltaRa.Database;
using System;
using System.Data;
using System.Data.Common;

namespace daltaRa.Data
{
    /// <summary>
    /// Static holder for the main system database, context and unit of work; the setters let
    /// callers replace the context and unit of work directly.
    /// </summary>
    public static class SysData
    {
        static daltaRaDatabase        m_database = null;
        static DbDataContext        m_dataContext = null;
        static DbUnitOfWork         m_unitOfWork = null;
        
        public static DebugService  debugService = new DebugService();


        /// <summary>
        /// OpenDatabase
        /// Returns false if the system database could not be opened
        /// </summary>
        /// <returns></returns>
        public static bool OpenDatabase()
        {
            try
            {
                // Guarded on the context, so after Dispose or ReCreateDataBase the next call opens
                // again.
                if (m_dataContext == null)
                {
                    m_database = new daltaRaDatabase();
                    // CreateDatabase if it doesn't already exist
                    // Leaves database connection open
                    if (CreateDatabase() == "")
                    {
                        m_dataContext = new DbDataContext(m_database.Open());
                        m_unitOfWork = new DbUnitOfWork(m_database);
                        // Call CreatDatabase again to refresh connection
                        CreateDatabase();
                    }
                    else return false;
                }
            }
            catch (Exception e)  { Console.WriteLine(e); return false; }
            return true;
        }

        /// <summary>
        /// CreateDatabase
        /// Note that the Db connecton is left open
        /// </summary>
        /// <returns></returns>
        public static string CreateDatabase()
        {
            // Throws NullReferenceException outside the try if m_database is null.
            DbConnection    dbConnection = m_database.GetConnection();
            DbBuilder       dbBuilder = new DbBuilder(dbConnection);
            string          errMsg = "";

            try
            {
                if (dbBuilder.CreateTheDatabase())
                {
                    debugService.WriteDebugInfo("A new database has been created.");
                }

                // Open Connection if it's not already
                if (dbConnection.State != ConnectionState.Open) dbConnection.Open();
            }
            catch (Exception e) { debugService.WriteDebugError(e); errMsg = e.Message; }

            return errMsg;
        }

        /// <summary>
        /// System DataContext accessor method.
        /// </summary>
        public static DbDataContext DataContext { get => m_dataContext; set => m_dataContext = value; }
        /// <summary>
        /// The system database instance.
        /// </summary>
        public static daltaRaDatabase Database() => m_database;
        /// <summary>
        /// System UofW accessor method.
        /// </summary>
        public static DbUnitOfWork UofW { get => m_unitOfWork; set => m_unitOfWork = value; }

        /// <summary>
        /// The old context and unit of work are dropped without Dispose, and none is built again;
        /// call SetUnitOfWork afterwards before using UofW.
        /// </summary>
        public static void ReCreateDataBase()
        {
            m_database = null;
            m_database = new daltaRaDatabase();

            m_dataContext = null;
            m_unitOfWork = null;

            CreateDatabase();
        }

        public static void SetUnitOfWork()
        {
            // Opens a new connection each call; the previous context and unit of work are replaced
            // without being disposed.
            m_dataContext = new DbDataContext(m_database.Open());
            m_unitOfWork = new DbUnitOfWork(m_database);
        }

        public static void Dispose()
        {
            // debugService is set to null, so calling CreateDatabase after Dispose throws on its
            // first logged error or creation message.
            debugService = null;
            m_database = null;
            m_dataContext?.Dispose();
            m_dataContext = null;
            m_unitOfWork?.Dispose();
            m_unitOfWork = null;
        }
    }
}
