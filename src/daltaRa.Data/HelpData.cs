using daltaRa.BusinessLayer;
using daltaRa.BusinessLayer.Debug;
using daltaRa.BusinessLayer.Import;
using daltaRa.Common;
using daltaRa.Database;
using System;
using System.Data;
using System.Data.Common;
using System.IO;

namespace daltaRa.Data
{
    /// <summary>
    /// Static holder for the help database; a context that has already been created makes later
    /// opens do nothing.
    /// </summary>
    public class HelpData
    {
        static daltaRaHelpDatabase m_helpDatabase;
        static DbDataContext     m_helpDataContext;        
        static DbUnitOfWorkHelp  m_unitOfWorkHelp; 

        /// <summary>
        /// OpenDatabase
        /// Returns false if the help database could not be opened
        /// </summary>
        /// <returns></returns>
        public static bool OpenHelpDatabase(bool withImports)
        {
            try
            {
                // Guarded on the context rather than the database, so a failed attempt builds a
                // new database object on the next call.
                if (m_helpDataContext == null)
                {
                    m_helpDatabase = new daltaRaHelpDatabase();
                    // CreateDatabase if it doesn't already exist
                    // Leaves database connection open
                    if (CheckHelpDatabase(false) == "")
                    {
                        m_helpDataContext = new DbDataContext(m_helpDatabase.Open("English"));
                        m_unitOfWorkHelp = new DbUnitOfWorkHelp(m_helpDatabase);
                        // The second pass runs imports once the context and unit of work are set;
                        // its error string is ignored, so an import failure still returns true.
                        CheckHelpDatabase(withImports);
                    }
                    else return false;
                }
            }
            catch (Exception e)  { Console.WriteLine(e); return false; }
            return true;
        }

        /// <summary>
        /// CheckTheDatabase()
        /// Checks to see if the Database exists, if not it will be created.
        /// If requested, the Help data will be imported.
        /// This will leave the Database connection open
        /// </summary>
        /// <returns></returns>
        public static string CheckHelpDatabase(bool withImports=true)
        {
            // Unit of Work and Data Context
            DbConnection    dbConnection = m_helpDatabase.GetConnection();
            // This context is never used or disposed; nulling it in finally does not release it.
            DbDataContext   dbDataContext = new DbDataContext(dbConnection);

            // If the database folder doesn't exist create it...
            DbHelpBuilder dbHelpBuilder = new DbHelpBuilder(dbConnection);
            // Folder creation is outside the try, so an IO error here throws to the caller instead
            // of being returned as a message.
            if (!Directory.Exists(daltaRaSpecialFolders.HelpDatabaseFolder))
                Directory.CreateDirectory(daltaRaSpecialFolders.HelpDatabaseFolder);
            string   errMsg = "";

            try
            {
                if (dbHelpBuilder.CreateTheDatabase())
                {
                    SysDebug.WriteDebugInfo("A new Help database has been created.");
                }

                // Open Connection if it's not already
                if (dbConnection.State != ConnectionState.Open) dbConnection.Open();

                // Imports run on every call with withImports true, not only when the database was
                // just created.
                if (withImports)
                {
                    // Import Help data...
                    new ImportServiceHelp().ImportHelpData();
                }
            }
            catch (Exception e) { SysDebug.WriteDebugError(e); errMsg = e.Message; }
            finally
            {
                if (dbHelpBuilder != null) dbHelpBuilder = null;
                if (dbDataContext != null) dbDataContext = null;
            }
            return errMsg;
        }

        public static DbDataContext HelpDataContext
        {
            get { return m_helpDataContext; }
        }

        public static daltaRaHelpDatabase Database() { return m_helpDatabase; }

        /// <summary>
        /// Help UofW accessor method.
        /// </summary>
        public static DbUnitOfWorkHelp UofW
        {
            get { return m_unitOfWorkHelp; }
        }
    }
}
