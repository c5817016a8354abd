/*
 * Creates the audit trails database through LINQ to SQL from the mapped AuditTrails and
 * AuditTrailDescriptions tables, but only when it does not already exist. CreateTheDatabase
 * returns true only when this call created it, and IsNewDatabase keeps that result for later
 * checks.
 */
using daltaRa.Common;
using TelroLix.Core;
using System;
using System.Data.Common;

namespace daltaRa.Database
{
    public class DbAuditTrailsBuilder : System.Data.Linq.DataContext
    {
        private const string K_SQL_TOKEN_VERSION = "version";
        private const string K_SQL_TOKEN_GO = "go";
        public System.Data.Linq.Table<DbAuditTrails> AuditTrails;
        public System.Data.Linq.Table<DbAuditTrailDescription> AuditTrailDescriptions;
        
        /// <summary>
        /// Becomes true only after creation succeeds; an existing database sets it to false, and a
        /// failed creation leaves it unchanged.
        /// </summary>
        private bool m_isNewDatabase;

        public DbAuditTrailsBuilder(string fileOrConnection) : base(fileOrConnection) { }
        public DbAuditTrailsBuilder(daltaRaAuditTrailsDatabase db) : base(db.Open("English")) { }
        public DbAuditTrailsBuilder(DbConnection connection) : base(connection) { }

        public bool IsNewDatabase
        {
            get { return this.m_isNewDatabase; }
        }

        /// <summary>
        /// Create the database
        /// </summary>
        public bool CreateTheDatabase()
        {
            if (DatabaseExists())
            {
                m_isNewDatabase = false;
                return (false);
            }
            else
            {
                try
                {
                    // The database and its tables come from this context's Table fields, and
                    // IsNewDatabase is set only after both calls return without error.
                    this.CreateDatabase();
                    this.SubmitChanges();

                    this.m_isNewDatabase = true;
                    return (true);
                }
                catch (Exception e)
                {
                    Console.WriteLine(e);
                }

                return (false);
            }
        }
    }
}
