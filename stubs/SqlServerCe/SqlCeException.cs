// Stand-in for SQL Server Compact's SqlCeException (System.Data.SqlServerCe), which can't be had
// here: an SQLite error (Mono.Data.Sqlite) told in SQL Server Compact's words where the program
// looks for them.
using System.Data.Common;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    [Serializable]
    public class SqlCeException : DbException
    {
        public SqlCeException(string message) : base(message)
        {
        }

        public SqlCeException(string message, Exception innerException) : base(message, innerException)
        {
        }

        internal static SqlCeException From(SqliteException e)
        {
            var table = Regex.Match(e.Message, @"no such table: (\S+)");
            if (table.Success)
                return new SqlCeException("The specified table does not exist. [ " + table.Groups[1].Value + " ]", e);
            var unique = Regex.Match(e.Message, @"UNIQUE constraint failed: (\w+)\.");
            if (unique.Success)
                return new SqlCeException(string.Format("A duplicate value cannot be inserted into a unique index. [ Table name = {0},Constraint name = PK_{0} ]", unique.Groups[1].Value), e);
            return new SqlCeException(e.Message, e);
        }
    }
}
