/*
 * Acts as a LINQ to SQL data context over the Help table, creating the database and loading help
 * content into it. CreateTheDatabase makes the schema only when none exists and records the
 * outcome in IsNewDatabase. ImportHelp passes this context to a HelpImporter, which loads the
 * about data first and then the help data. Errors from either step are logged and swallowed, so
 * callers see no exception.
 */
using System;
using System.Data.Common;
using System.Data.Linq;
using System.Data.SqlClient;
using System.Data.SqlServerCe;
using Newtonsoft.Json;
using daltaRa.Common;

namespace daltaRa.Database
{
    public class DbHelpBuilder : System.Data.Linq.DataContext
    {

        public Table<DbHelp> Help;


        private const string K_SQL_TOKEN_VERSION = "version";
        private const string K_SQL_TOKEN_GO = "go";
        bool m_isNewDatabase;

        //*************************************************************************
        //PULBIC
        //*************************************************************************
        public DbHelpBuilder(string fileOrConnection) : base(fileOrConnection) { }
        public DbHelpBuilder(daltaRaHelpDatabase db) : base(db.Open("English")) { }
        public DbHelpBuilder(DbConnection connection) : base(connection) { }
        /// <summary>
        /// Stays false until CreateTheDatabase has actually created a new database.
        /// </summary>
        public bool IsNewDatabase { get { return m_isNewDatabase; } }


        //*************************************************************************
        //PULBIC METHODS
        //*************************************************************************

        /// <summary>
        /// Creates a new database modeling 
        /// our current data structures defined in the Database Map for LINQ.
        /// </summary>
        public bool CreateTheDatabase()
        {
            // An existing database is left as it is, and the method returns false.
            if (DatabaseExists())
            {
                m_isNewDatabase = false;
                return false;
            }

            try
            {
                CreateDatabase();
                SubmitChanges();
                m_isNewDatabase = true;
                return true;
            }
            catch (Exception e)
            {
                // A failed create is written to the console and the method returns false.
                // IsNewDatabase keeps its earlier value.
                Console.WriteLine(e);
            }

            return false;
        }


        public void ImportHelp(DbUnitOfWorkHelp uofw)
        {
            HelpImporter importer = new HelpImporter(this);

            try
            {
                importer.ImportAbout();
                SysDebug.WriteDebug(String.Format("Import Help data"));
                importer.ImportHelp();
                importer.Dispose();
            }
            catch (Exception ex)
            {
                // A failure in either import step is logged here and not passed on, so the caller
                // cannot tell whether the import succeeded.
                SysDebug.WriteDebugError(ex);
            }
            importer = null;
        }
    }
}
