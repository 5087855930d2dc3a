using System;
using System.Data.Common;
using Npgsql;

namespace Impression.DB.Tools
{
    /// <summary>Connections to the PostgreSQL server that stands in for SQL Server. A data source
    /// is "host", "host,port" or "host:port".</summary>
    internal static class PostgresConnections
    {
        internal static string ConnectionString(string dataSource, string catalog, string username, string password, bool encrypt, bool trustServerCertificate, int timeoutSeconds)
        {
            var b = new NpgsqlConnectionStringBuilder();
            string host = (dataSource ?? "").Trim();
            int sep = host.LastIndexOfAny(new[] { ',', ':' });
            int port;
            if (sep > 0 && int.TryParse(host.Substring(sep + 1), out port))
            {
                b.Port = port;
                host = host.Substring(0, sep);
            }
            b.Host = host;
            b.Database = catalog;
            b.Username = username;
            b.Password = password;
            b.Timeout = Math.Max(1, timeoutSeconds);
            b.SslMode = encrypt ? (trustServerCertificate ? SslMode.Require : SslMode.VerifyFull) : SslMode.Disable;
            b.Pooling = true;
            return b.ToString();
        }

        internal static DbConnection Open(string connectionString)
        {
            var c = new NpgsqlConnection(connectionString);
            c.Open();
            return c;
        }

        /// <summary>A database name written as a quoted identifier (names can't be parameters).</summary>
        internal static string QuoteIdentifier(string name)
        {
            return "\"" + (name ?? "").Replace("\"", "\"\"") + "\"";
        }
    }
}
