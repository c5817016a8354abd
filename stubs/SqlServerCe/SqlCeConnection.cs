// Stand-in for SQL Server Compact's SqlCeConnection (System.Data.SqlServerCe), which can't be had
// here: the database file named by "Data Source" is an SQLite file opened through Mono.Data.Sqlite.
// LINQ to SQL knows this type by its full name and then speaks SQL Server Compact's dialect; the
// commands turn that dialect into SQLite's (SqlCeDialect). Password, Max Database Size, LCID and
// Encrypt have no use in SQLite and are ignored.
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeConnection : DbConnection
    {
        private string m_connectionString = string.Empty;
        private SqliteConnection m_inner;

        public SqlCeConnection()
        {
        }

        public SqlCeConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public override string ConnectionString
        {
            get { return m_connectionString; }
            set { m_connectionString = value ?? string.Empty; }
        }

        /// <summary>The database file, as SQL Server Compact names it.</summary>
        public override string DataSource
        {
            get { return GetDataSource(m_connectionString); }
        }

        public override string Database
        {
            get { return DataSource; }
        }

        public override string ServerVersion
        {
            get { return "4.0.8876.1"; }
        }

        public override ConnectionState State
        {
            get { return m_inner == null ? ConnectionState.Closed : m_inner.State; }
        }

        internal SqliteConnection Inner
        {
            get { return m_inner; }
        }

        public override void Open()
        {
            if (State == ConnectionState.Open)
                throw new InvalidOperationException("The connection is already open.");
            var file = DataSource;
            if (!File.Exists(file))
                throw new SqlCeException("The database file cannot be found. Check the path to the database. [ Data Source = " + file + " ]");
            m_inner = new SqliteConnection(GetSqliteConnectionString(file));
            m_inner.Open();
        }

        public override void Close()
        {
            if (m_inner != null)
            {
                m_inner.Dispose();
                m_inner = null;
            }
        }

        public override void ChangeDatabase(string databaseName)
        {
            throw new NotSupportedException();
        }

        public new SqlCeCommand CreateCommand()
        {
            return new SqlCeCommand { Connection = this };
        }

        protected override DbCommand CreateDbCommand()
        {
            return CreateCommand();
        }

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel)
        {
            if (m_inner == null)
                throw new InvalidOperationException("The connection is not open.");
            return new SqlCeTransaction(this, m_inner.BeginTransaction());
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
                Close();
            base.Dispose(disposing);
        }

        internal static string GetDataSource(string connectionString)
        {
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
            object value;
            if (builder.TryGetValue("Data Source", out value) || builder.TryGetValue("DataSource", out value))
                return Convert.ToString(value).Trim();
            return string.Empty;
        }

        internal static string GetSqliteConnectionString(string file)
        {
            // A busy connection waits for another one of the program instead of failing at once,
            // as SQL Server Compact does.
            return new DbConnectionStringBuilder { { "Data Source", file }, { "Version", 3 }, { "Default Timeout", 30 } }.ConnectionString;
        }
    }
}
