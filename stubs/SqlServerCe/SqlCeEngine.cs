// Stand-in for SQL Server Compact's SqlCeEngine (System.Data.SqlServerCe), which can't be had here:
// creates, compacts and checks the SQLite file named by the connection string's Data Source.
// LINQ to SQL finds this class by name in the connection's assembly to create a database.
using System.IO;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public sealed class SqlCeEngine : IDisposable
    {
        private readonly string m_file;

        public SqlCeEngine(string connectionString)
        {
            m_file = SqlCeConnection.GetDataSource(connectionString);
        }

        public void CreateDatabase()
        {
            if (File.Exists(m_file))
                throw new SqlCeException("The database file already exists. Database : " + m_file);
            SqliteConnection.CreateFile(m_file);
        }

        /// <summary>
        /// Writes a compacted copy to the destination's Data Source, or compacts the file in place
        /// when no destination is given.
        /// </summary>
        public void Compact(string destinationConnectionString)
        {
            var destination = string.IsNullOrEmpty(destinationConnectionString) ? null : SqlCeConnection.GetDataSource(destinationConnectionString);
            if (destination != null && File.Exists(destination))
                throw new SqlCeException("The database file already exists. Database : " + destination);
            Execute(cmd =>
            {
                cmd.CommandText = destination == null ? "VACUUM" : "VACUUM INTO @file";
                cmd.Parameters.Add(new SqliteParameter("@file", destination));
                return cmd.ExecuteNonQuery();
            });
        }

        public bool Verify()
        {
            return Execute(cmd =>
            {
                cmd.CommandText = "PRAGMA integrity_check";
                return Convert.ToString(cmd.ExecuteScalar());
            }) == "ok";
        }

        private T Execute<T>(Func<SqliteCommand, T> run)
        {
            if (!File.Exists(m_file))
                throw new SqlCeException("The database file cannot be found. Check the path to the database. [ Data Source = " + m_file + " ]");
            try
            {
                using (var connection = new SqliteConnection(SqlCeConnection.GetSqliteConnectionString(m_file)))
                {
                    connection.Open();
                    using (var cmd = connection.CreateCommand())
                        return run(cmd);
                }
            }
            catch (SqliteException e)
            {
                throw SqlCeException.From(e);
            }
        }

        public void Dispose()
        {
        }
    }
}
