/*
 * Keeps two fixed lists of tables, one for a project's content and one for a connector database,
 * each entry pairing a table name with its CREATE TABLE statement. Ensure walks one list in order
 * and tests each table with Exists, which counts a table as present when a query that reads no
 * rows succeeds. A missing table is either created through Sql.Execute or reported by an
 * exception. Ensure returns the names of the tables it created.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Impression.DB.Helpers;

namespace Impression.Database
{
    /// <summary>The one schema of a project database and of a connector database, in SQL that
    /// SQLite and PostgreSQL both take.</summary>
    internal static class Schema
    {
        /// <summary>
        /// Time columns are VARCHAR(40) text; the 28-character form written by Sql.Time fits within
        /// that width.
        /// </summary>
        internal static readonly KeyValuePair<string, string>[] ContentTables =
        {
            Table("course_info", "name VARCHAR(100) PRIMARY KEY, value TEXT"),
            Table("lessons", "lesson_id VARCHAR(100) PRIMARY KEY, title TEXT, identifier TEXT, lesson_type INTEGER, classification TEXT, properties TEXT, data TEXT, modified VARCHAR(40)"),
            Table("locks", "lock_id VARCHAR(100) PRIMARY KEY, lesson_id VARCHAR(100), lock_type INTEGER, username TEXT, machine TEXT, session_id VARCHAR(100), lock_date VARCHAR(40)"),
            Table("notes", "note_id VARCHAR(100) PRIMARY KEY, lesson_id VARCHAR(100), sbid VARCHAR(100), username TEXT, machine TEXT, created VARCHAR(40), note TEXT"),
            Table("change_logs", "entry_id VARCHAR(100) PRIMARY KEY, seq INTEGER, lesson_id VARCHAR(100), logged VARCHAR(40), username TEXT, change_type TEXT, property_name TEXT, description TEXT, sbid VARCHAR(100), sb_identifier TEXT, sb_title TEXT"),
            Table("milestones", "milestone_id VARCHAR(100) PRIMARY KEY, lesson_id VARCHAR(100), title TEXT, created VARCHAR(40), username TEXT, data TEXT"),
            Table("autonumbers", "name VARCHAR(100) PRIMARY KEY, value INTEGER")
        };

        /// <summary>
        /// user_rights has the composite key (username, db_id), so a user has one rights value per
        /// content database.
        /// </summary>
        internal static readonly KeyValuePair<string, string>[] ConnectorTables =
        {
            Table("content_databases", "db_id INTEGER PRIMARY KEY, catalog VARCHAR(128), data_source TEXT, username TEXT, password TEXT, title TEXT, description TEXT"),
            Table("user_rights", "username VARCHAR(128), db_id INTEGER, rights INTEGER, PRIMARY KEY (username, db_id)"),
            Table("superusers", "username VARCHAR(128) PRIMARY KEY")
        };

        private static KeyValuePair<string, string> Table(string name, string columns)
        {
            // For example, Table("superusers", "username VARCHAR(128) PRIMARY KEY") gives the key
            // "superusers" and the value "CREATE TABLE superusers (username VARCHAR(128) PRIMARY
            // KEY)".
            return new KeyValuePair<string, string>(name, "CREATE TABLE " + name + " (" + columns + ")");
        }

        /// <summary>Checks that every table is there and can be read; makes the missing ones when
        /// createMissing, else fails naming them. Returns the tables made.</summary>
        internal static List<string> Ensure(DbConnection connection, IEnumerable<KeyValuePair<string, string>> tables, bool createMissing)
        {
            var made = new List<string>();
            foreach (var t in tables)
            {
                // Only whether the table exists is checked; an existing table is kept as it is,
                // whatever its columns.
                if (Exists(connection, t.Key)) continue;
                // Stops at the first missing table, so the message names only that table and not
                // any later ones.
                if (!createMissing) throw new InvalidOperationException("The database has no table " + t.Key + ".");
                // No transaction is used, so if a later CREATE throws, tables already created in
                // this call stay in place.
                Sql.Execute(connection, null, t.Value);
                made.Add(t.Key);
            }
            return made;
        }

        private static bool Exists(DbConnection connection, string table)
        {
            // Reading no rows of the table works on both engines; a missing table throws.
            try
            {
                // The name is joined into the SQL text and comes from the fixed lists above. Any
                // DbException, not only a missing table, makes the table count as absent.
                Sql.Scalar(connection, null, "SELECT COUNT(*) FROM " + table + " WHERE 1 = 0");
                return true;
            }
            catch (DbException)
            {
                return false;
            }
        }
    }
}
