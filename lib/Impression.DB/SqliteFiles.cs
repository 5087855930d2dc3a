using System.Data.Common;
using System.IO;
using Microsoft.Data.Sqlite;

namespace Impression.Database.SQLite
{
    /// <summary>Opens the SQLite file of a file project.</summary>
    internal static class SqliteFiles
    {
        /// <summary>An open connection to an existing file (a missing file is an error, never made anew).</summary>
        internal static DbConnection Open(string filename)
        {
            if (!File.Exists(filename)) throw new FileNotFoundException("The project database file does not exist.", filename);
            var builder = new SqliteConnectionStringBuilder { DataSource = filename, Mode = SqliteOpenMode.ReadWrite };
            var connection = new SqliteConnection(builder.ToString());
            connection.Open();
            return connection;
        }
    }
}
