/*
 * Builds new, unopened SQL Server Express and SQL Server Compact connections. Express methods take
 * a database name and use the shared static ServerName as the data source. Compact methods take a
 * file name.
 */
using System;

using System.Data.SqlServerCe;
using System.Data.SqlClient;

namespace daltaRa.Database
{
  public class DbConnectionHelper
  {
    /// <summary>
    /// Defaults to the local SQLEXPRESS instance, so machine PC1 gives PC1\SQLEXPRESS. It is
    /// static, so setting ServerName affects every later Express connection.
    /// </summary>
    static string m_serverName = String.Format("{0}\\SQLEXPRESS", Environment.MachineName);
    public static string ServerName
    {
      get { return m_serverName; }
      set { m_serverName = value; }
    }

    public static SqlConnection GetExpressConnection(string databaseName)
    {
      return new SqlConnection(new DbSqlCeConnectionStringBuilder
      {
        DataSource = m_serverName
      }.GetSqlExpressConnectionString(databaseName));
    }

    public static SqlCeConnection GetSqlCeConnection(string fileName)
    {
      return new SqlCeConnection(new DbSqlCeConnectionStringBuilder(fileName).ToString());
    }

    public static SqlConnection GetExpressHelpConnection(string databaseName)
    {
      // This builds the same connection string as GetExpressConnection.
      return new SqlConnection(new DbSqlCeConnectionStringBuilder
      {
        DataSource = m_serverName
      }.GetSqlExpressConnectionString(databaseName));
    }

    public static SqlCeConnection GetSqlCeHelpConnection(string fileName)
    {
      return new SqlCeConnection(new DbSqlCeConnectionStringBuilder(fileName).ToString());
    }

  }
}
