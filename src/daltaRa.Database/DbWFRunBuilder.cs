/*
 * Creates the workflow run database through LINQ to SQL from the WorkflowRun, WorkflowReports and
 * WorkflowReportEvent tables, but only when it does not already exist. CreateTheDatabase returns
 * true only when this call created it, and IsNewDatabase keeps that result.
 */
using daltaRa.Common;
using TelroLix.Core;
using System;
using System.Data.Common;

namespace daltaRa.Database
{
    public class DbWFRunBuilder : System.Data.Linq.DataContext
    {
        private const string K_SQL_TOKEN_VERSION = "version";
        private const string K_SQL_TOKEN_GO = "go";
        public System.Data.Linq.Table<DbWorkflowRun> WorkflowRun;
        public System.Data.Linq.Table<DbWorkflowReport> WorkflowReports;
        public System.Data.Linq.Table<WorkflowReports.DbWorkflowReportEvent> WorkflowReportEvent;
        
        /// <summary>
        /// Becomes true only after CreateDatabase and SubmitChanges both succeed; an existing
        /// database sets it to false.
        /// </summary>
        private bool m_isNewDatabase;

        public DbWFRunBuilder(string fileOrConnection) : base(fileOrConnection) { }
        public DbWFRunBuilder(daltaRaDatabase db) : base(db.Open()) { }
        public DbWFRunBuilder(DbConnection connection) : base(connection) { }

        public bool IsNewDatabase
        {
            get { return this.m_isNewDatabase; }
        }

        /// <summary>
        /// Create the database
        /// </summary>
        public bool CreateTheDatabase()
        {
            // An existing database is left as it is: no tables are checked or added to it.
            if (DatabaseExists())
            {
                m_isNewDatabase = false;
                return (false);
            }
            else
            {
                try
                {
                    this.CreateDatabase();
                    this.SubmitChanges();

                    this.m_isNewDatabase = true;
                    return (true);
                }
                catch (Exception e)
                {
                    // A failure is only written to the console, and false is returned below.
                    Console.WriteLine(e);
                }

                return (false);
            }
        }
    }
}
