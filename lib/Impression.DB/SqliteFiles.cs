using System.Data.Common;
using System.IO;
using Microsoft.Data.Sqlite;

namespace Impression.Database.SQLite
{
    /// <summary>Opens the SQLite file of a file project.</summary>
    internal static class SqliteFiles
    {
        /// <summary>An open connection to an existing file (a missing file is an error, never made anew).
        /// Not pooled, so the file is free again once the connection closes (Windows can then delete or copy it).</summary>
        internal static DbConnection Open(string filename)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException("The project database file does not exist.", filename);
            var builder = new SqliteConnectionStringBuilder { DataSource = filename, Mode = SqliteOpenMode.ReadWrite, Pooling = false };
            var connection = new SqliteConnection(builder.ToString());
            connection.Open();
            return connection;
        }
    }
}
