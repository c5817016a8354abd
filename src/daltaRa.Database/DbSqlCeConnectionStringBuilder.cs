using System.Data.Common;
using System.Data.SqlClient;

namespace daltaRa.Database
{
    /// <summary>
    /// Connection strings of the program's databases: a SQL Server Compact file with the settings
    /// every database of the program uses, or a database on a SQL Server Express instance.
    /// </summary>
    public class DbSqlCeConnectionStringBuilder : DbConnectionStringBuilder
    {
        public DbSqlCeConnectionStringBuilder()
        {
        }

        public DbSqlCeConnectionStringBuilder(string fileName)
        {
            DataSource = fileName;
            this["Max Database Size"] = 4091;
            this["LCID"] = 1033;
            this["Encrypt"] = false;
            this["Password"] = DbBase.DBPassword;
        }

        /// <summary>
        /// The database file, or the server instance for SQL Server Express.
        /// </summary>
        public string DataSource
        {
            get { return ContainsKey("Data Source") ? (string)this["Data Source"] : string.Empty; }
            set { this["Data Source"] = value; }
        }

        public string GetSqlExpressConnectionString(string databaseName)
        {
            return new SqlConnectionStringBuilder
            {
                DataSource = DataSource,
                InitialCatalog = databaseName,
                IntegratedSecurity = true
            }.ConnectionString;
        }
    }
}
