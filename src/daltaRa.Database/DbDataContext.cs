using System.Data.Linq;
using System.Data.Linq.Mapping;
using TelroLix.Core;
using System.Diagnostics;
using System;
using System.Data.Common;
using System.Data.SqlServerCe;
using System.IO;
using daltaRa.Common;


namespace daltaRa.Database
{
    /// <summary>
    /// Database Context containing all the definitions for the Tables and Structures in the database
    /// </summary>
    [Database(Name = DbConstants.K_DATABASE_NAME)]
    public class DbDataContext : DataContext
    {
        /// <summary>
        /// Constructor for a file
        /// </summary>
        /// <param name="fileOrConnection"></param>
        public DbDataContext(string fileOrConnection) : base(fileOrConnection) { }

        /// <summary>
        /// Constructor for a DBConnection
        /// </summary>
        /// <param name="connection"></param>
        public DbDataContext(DbConnection connection) : base(connection) { }

        /// <summary>
        /// Set the Log output
        /// </summary>
        /// <param name="path">Path to place the log</param>
        [Conditional("DEBUG")]
        public void LogTo(string path)
        {
            // The writer is never closed here and is replaced on each call. In non-DEBUG builds
            // every call to this method is removed by the compiler.
            TextWriter log = new StreamWriter(path);
            this.Log = log;
        }

        /// <summary>
        /// Get the database Version
        /// </summary>
        /// <returns>Version in the database</returns>
        public int GetDatabaseVersion()
        {
           var versionRespository = new DbVersionRepository(this);

           // Uses the Major part of the first Version row. If there are no rows, GetFirst decides
           // what happens.
           var databaseVersion = versionRespository.GetFirst().Major;

           if (versionRespository != null)
           {
               versionRespository.Dispose();
               versionRespository = null;
           }

            return databaseVersion;
        }
    }
}
