// Stand-in for SQL Server Compact's SqlCeCommand (System.Data.SqlServerCe), which can't be had
// here: each call turns the command text from SQL Server Compact's dialect into SQLite's
// (SqlCeDialect) and runs it on the connection's SQLite connection (Mono.Data.Sqlite).
using System.Collections.Generic;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace System.Data.SqlServerCe
{
    public enum ResultSetOptions
    {
        None = 0,
        Updatable = 1,
        Scrollable = 2,
        Sensitive = 4,
        Insensitive = 8,
    }

    public sealed class SqlCeCommand : DbCommand
    {
        private readonly SqlCeParameterCollection m_parameters = new SqlCeParameterCollection();

        public SqlCeCommand()
        {
            CommandText = string.Empty;
            CommandType = CommandType.Text;
        }

        public SqlCeCommand(string commandText) : this()
        {
            CommandText = commandText;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }

        public new SqlCeConnection Connection { get; set; }

        protected override DbConnection DbConnection
        {
            get { return Connection; }
            set { Connection = (SqlCeConnection)value; }
        }

        public new SqlCeTransaction Transaction { get; set; }

        protected override DbTransaction DbTransaction
        {
            get { return Transaction; }
            set { Transaction = (SqlCeTransaction)value; }
        }

        public new SqlCeParameterCollection Parameters
        {
            get { return m_parameters; }
        }

        protected override DbParameterCollection DbParameterCollection
        {
            get { return m_parameters; }
        }

        public new SqlCeParameter CreateParameter()
        {
            return new SqlCeParameter();
        }

        protected override DbParameter CreateDbParameter()
        {
            return CreateParameter();
        }

        public override void Cancel()
        {
        }

        public override void Prepare()
        {
        }

        public override int ExecuteNonQuery()
        {
            return Run(cmd => { using (cmd) return cmd.ExecuteNonQuery(); });
        }

        public override object ExecuteScalar()
        {
            return Run(cmd => { using (cmd) return cmd.ExecuteScalar(); });
        }

        public new SqlCeDataReader ExecuteReader()
        {
            return ExecuteReader(CommandBehavior.Default);
        }

        public new SqlCeDataReader ExecuteReader(CommandBehavior behavior)
        {
            return Run(cmd => new SqlCeDataReader(cmd, cmd.ExecuteReader(behavior)));
        }

        /// <summary>
        /// The rows of the query, read as a reader; the options (scrolling, updating) go unused by
        /// the program, which reads the rows forwards.
        /// </summary>
        public SqlCeResultSet ExecuteResultSet(ResultSetOptions options)
        {
            return Run(cmd => new SqlCeResultSet(cmd, cmd.ExecuteReader()));
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            return ExecuteReader(behavior);
        }

        private T Run<T>(Func<SqliteCommand, T> execute)
        {
            if (Connection == null || Connection.Inner == null)
                throw new InvalidOperationException("ExecuteReader requires an open and available Connection. The connection's current state is closed.");
            var cmd = Connection.Inner.CreateCommand();
            cmd.CommandText = SqlCeDialect.Translate(CommandText);
            if (Transaction != null)
                cmd.Transaction = Transaction.Inner;
            foreach (SqlCeParameter p in m_parameters)
                cmd.Parameters.Add(p.ToSqlite());
            try
            {
                return execute(cmd);
            }
            catch (SqliteException e)
            {
                throw SqlCeException.From(e);
            }
        }
    }

    public sealed class SqlCeParameter : DbParameter
    {
        private SqlDbType m_sqlDbType = SqlDbType.NVarChar;
        private object m_value;

        public SqlCeParameter()
        {
            ParameterName = string.Empty;
            SourceColumn = string.Empty;
        }

        public SqlCeParameter(string parameterName, object value) : this()
        {
            ParameterName = parameterName;
            Value = value;
        }

        public SqlCeParameter(string parameterName, SqlDbType dbType, int size) : this()
        {
            ParameterName = parameterName;
            SqlDbType = dbType;
            Size = size;
        }

        public SqlDbType SqlDbType
        {
            get { return m_sqlDbType; }
            set { m_sqlDbType = value; }
        }

        public override DbType DbType { get; set; }
        public override ParameterDirection Direction { get; set; }
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; }
        public override int Size { get; set; }
        public override string SourceColumn { get; set; }
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; }

        public override object Value
        {
            get { return m_value; }
            set { m_value = value; }
        }

        public override void ResetDbType()
        {
            m_sqlDbType = SqlDbType.NVarChar;
        }

        internal SqliteParameter ToSqlite()
        {
            var value = m_value ?? DBNull.Value;
            // SQLite stores a Guid as text here, as SQL Server Compact compares it.
            if (value is Guid)
                value = value.ToString();
            return new SqliteParameter(ParameterName, value);
        }
    }

    public sealed class SqlCeParameterCollection : DbParameterCollection
    {
        private readonly List<SqlCeParameter> m_items = new List<SqlCeParameter>();

        public override int Count
        {
            get { return m_items.Count; }
        }

        public override object SyncRoot
        {
            get { return m_items; }
        }

        public SqlCeParameter Add(SqlCeParameter value)
        {
            m_items.Add(value);
            return value;
        }

        public SqlCeParameter Add(string parameterName, SqlDbType type, int size)
        {
            return Add(new SqlCeParameter(parameterName, type, size));
        }

        public SqlCeParameter AddWithValue(string parameterName, object value)
        {
            return Add(new SqlCeParameter(parameterName, value));
        }

        public override int Add(object value)
        {
            m_items.Add((SqlCeParameter)value);
            return m_items.Count - 1;
        }

        public override void AddRange(Array values)
        {
            foreach (var value in values)
                Add(value);
        }

        public override void Clear()
        {
            m_items.Clear();
        }

        public override bool Contains(object value)
        {
            return m_items.Contains((SqlCeParameter)value);
        }

        public override bool Contains(string value)
        {
            return IndexOf(value) >= 0;
        }

        public override void CopyTo(Array array, int index)
        {
            ((System.Collections.ICollection)m_items).CopyTo(array, index);
        }

        public override System.Collections.IEnumerator GetEnumerator()
        {
            return m_items.GetEnumerator();
        }

        public override int IndexOf(object value)
        {
            return m_items.IndexOf((SqlCeParameter)value);
        }

        public override int IndexOf(string parameterName)
        {
            return m_items.FindIndex(p => string.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase));
        }

        public override void Insert(int index, object value)
        {
            m_items.Insert(index, (SqlCeParameter)value);
        }

        public override void Remove(object value)
        {
            m_items.Remove((SqlCeParameter)value);
        }

        public override void RemoveAt(int index)
        {
            m_items.RemoveAt(index);
        }

        public override void RemoveAt(string parameterName)
        {
            RemoveAt(IndexOf(parameterName));
        }

        protected override DbParameter GetParameter(int index)
        {
            return m_items[index];
        }

        protected override DbParameter GetParameter(string parameterName)
        {
            return m_items[IndexOf(parameterName)];
        }

        protected override void SetParameter(int index, DbParameter value)
        {
            m_items[index] = (SqlCeParameter)value;
        }

        protected override void SetParameter(string parameterName, DbParameter value)
        {
            m_items[IndexOf(parameterName)] = (SqlCeParameter)value;
        }
    }
}
