/*
 * Wraps ADO.NET calls so that SQL runs with its values bound as parameters on any DbConnection.
 * Command builds the command; Execute, Scalar and Rows each build one, run it and dispose of it.
 * Rows returns each row as a dictionary, and Text and Int read typed values from those
 * dictionaries with fallbacks for missing or null columns. The two Time overloads convert between
 * DateTime and the UTC text stored in the time columns.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;

namespace Impression.DB.Helpers
{
    /// <summary>Runs SQL with its values as parameters (@name), on either engine.</summary>
    internal static class Sql
    {
        /// <summary>Makes a command; args are name/value pairs ("@id", id, ...).</summary>
        internal static DbCommand Command(DbConnection connection, DbTransaction transaction, string sql, params object[] args)
        {
            DbCommand cmd = connection.CreateCommand();
            cmd.CommandText = sql;
            cmd.Transaction = transaction;
            // Reads the arguments in pairs; an odd last argument is ignored, so ("@id", 5,
            // "@name") adds only @id.
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                DbParameter p = cmd.CreateParameter();
                // Throws InvalidCastException if a name position holds something other than a
                // string.
                p.ParameterName = (string)args[i];
                // A null value is sent as DBNull, which the provider passes on as SQL NULL.
                p.Value = args[i + 1] ?? DBNull.Value;
                cmd.Parameters.Add(p);
            }
            return cmd;
        }

        internal static int Execute(DbConnection connection, DbTransaction transaction, string sql, params object[] args)
        {
            // Returns the provider's count of affected rows.
            using (var cmd = Command(connection, transaction, sql, args)) return cmd.ExecuteNonQuery();
        }

        internal static object Scalar(DbConnection connection, DbTransaction transaction, string sql, params object[] args)
        {
            using (var cmd = Command(connection, transaction, sql, args))
            {
                object v = cmd.ExecuteScalar();
                // Callers test only for null, which covers both a NULL result and a query that
                // returns no rows.
                return v == DBNull.Value ? null : v;
            }
        }

        /// <summary>Reads every row, each as a map of column name (lower case) to value.</summary>
        internal static List<Dictionary<string, object>> Rows(DbConnection connection, DbTransaction transaction, string sql, params object[] args)
        {
            var rows = new List<Dictionary<string, object>>();
            using (var cmd = Command(connection, transaction, sql, args))
            using (var r = cmd.ExecuteReader())
            {
                while (r.Read())
                {
                    // Keys keep the case the provider reports, but lookups ignore case. If two
                    // columns share a name, the later one wins.
                    var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                    for (int i = 0; i < r.FieldCount; i++) row[r.GetName(i)] = r.IsDBNull(i) ? null : r.GetValue(i);
                    rows.Add(row);
                }
            }
            return rows;
        }

        internal static string Text(Dictionary<string, object> row, string column)
        {
            object v;
            // A missing column or a null value gives ""; a number such as 3.5 becomes "3.5" in
            // every culture.
            return row.TryGetValue(column, out v) && v != null ? Convert.ToString(v, CultureInfo.InvariantCulture) : "";
        }

        internal static int Int(Dictionary<string, object> row, string column)
        {
            object v;
            // A missing column or a null value gives 0. Text that is not a number, or a value
            // outside the Int32 range, throws.
            return row.TryGetValue(column, out v) && v != null ? Convert.ToInt32(v, CultureInfo.InvariantCulture) : 0;
        }

        /// <summary>Times are kept as UTC round-trip text, which sorts in time order on both engines.</summary>
        internal static string Time(DateTime time)
        {
            // Writes a fixed-width form with seven fractional digits and a trailing Z, so plain
            // text comparison orders times correctly. A DateTime of Unspecified kind is treated as
            // local.
            return time.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.fffffff'Z'", CultureInfo.InvariantCulture);
        }

        internal static DateTime Time(string text)
        {
            DateTime t;
            // The text is read as UTC and returned as local time, so Time(Time(x)) gives back x in
            // local time. Empty or unparsable text gives DateTime.MinValue.
            return DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out t)
                ? t.ToLocalTime() : DateTime.MinValue;
        }
    }
}
