/*
 * Manages a connector catalog on a PostgreSQL server through the Npgsql helpers. Each query opens
 * its own connection from the stored connector settings and disposes it afterwards. Content
 * databases are built from content_databases rows, each paired with CurrentUser's rights, which
 * are looked up in superusers and then in user_rights. Usernames are stored and compared trimmed
 * and lower-cased. MakeContentDatabase creates the catalog, makes its tables, lists it with the
 * next db_id and then grants CurrentUser Administrator on it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.Linq;
using Impression.Database;
using Impression.DB.Helpers;
using Impression.DB.Tools;

namespace Impression.DB
{
    /// <summary>
    /// The connector database of a database server (PostgreSQL in SQL Server's place): the list of
    /// the server's content databases, the users' rights on each and the superusers. Validating
    /// with createMissing makes the connector's tables when they are missing; whoever makes them
    /// becomes the first superuser.
    /// </summary>
    public class SQLConnectorDatabase : ValidatedDatabase
    {
        /// <summary>A content database as the connector lists it.</summary>
        public class ContentDBQLDBRecord
        {
            /// <summary>
            /// Assigned in MakeContentDatabase as the largest listed id plus one; user_rights rows
            /// refer to it.
            /// </summary>
            public int DBId { get; internal set; }
            public string Catalog { get; internal set; }
            /// <summary>
            /// May be empty, in which case SQLContentDatabase connects with the connector's data
            /// source.
            /// </summary>
            public string DataSource { get; internal set; }
            public string Username { get; internal set; }
            public string Password { get; internal set; }
            public string Title { get; internal set; }
            public string Description { get; internal set; }
        }

        /// <summary>The accessible content databases: a read-only list of databases that also
        /// converts to the list of their records.</summary>
        public class AccessibleContentDatabases : ReadOnlyCollection<SQLContentDatabase>
        {
            /// <summary>
            /// Wraps the given list rather than copying it.
            /// </summary>
            internal AccessibleContentDatabases(IList<SQLContentDatabase> list) : base(list) { }

            /// <summary>
            /// Builds a new list of each database's Record, the same record objects the databases
            /// hold.
            /// </summary>
            public static implicit operator List<ContentDBQLDBRecord>(AccessibleContentDatabases databases)
            {
                return databases.Select(d => d.Record).ToList();
            }
        }

        /// <summary>Seconds to wait for a server connection.</summary>
        public static int DefaultConnectTimeoutSeconds = 15;

        public string ConnectorDataSource { get; private set; }
        public string ConnectorCatalog { get; private set; }
        public string ConnectorUsername { get; private set; }
        public string ConnectorPassword { get; private set; }
        public bool EncryptConnection { get; private set; }
        public bool TrustServerCertificate { get; private set; }
        /// <summary>
        /// Rights and superuser checks in GetContentDatabases and GetContentDatabase are made for
        /// this user.
        /// </summary>
        public string CurrentUser { get; private set; }
        public string CurrentMachine { get; private set; }

        public SQLConnectorDatabase(string dataSource, string catalog, string username, string password)
            : this(dataSource, catalog, username, password, null, null) { }

        /// <summary>
        /// Null or empty user or machine names keep the system values set by the chained
        /// constructor. Encryption stays off.
        /// </summary>
        public SQLConnectorDatabase(string dataSource, string catalog, string username, string password, string currentUser, string currentMachine)
            : this(dataSource, catalog, username, password, false, false)
        {
            if (!string.IsNullOrEmpty(currentUser)) CurrentUser = currentUser;
            if (!string.IsNullOrEmpty(currentMachine)) CurrentMachine = currentMachine;
        }

        /// <summary>
        /// Null settings are stored as empty strings.
        /// </summary>
        public SQLConnectorDatabase(string dataSource, string catalog, string username, string password, bool encryptConnection, bool trustServerCertificate)
        {
            ConnectorDataSource = dataSource ?? "";
            ConnectorCatalog = catalog ?? "";
            ConnectorUsername = username ?? "";
            ConnectorPassword = password ?? "";
            EncryptConnection = encryptConnection;
            TrustServerCertificate = trustServerCertificate;
            CurrentUser = SystemInformation.CurrentUser;
            CurrentMachine = SystemInformation.MachineName;
        }

        /// <summary>
        /// Always uses the connector's data source, so it reaches the connector's server whatever
        /// catalog it is given. The timeout is read from the static field at each call.
        /// </summary>
        internal string ServerConnectionString(string catalog, string username, string password)
        {
            return PostgresConnections.ConnectionString(ConnectorDataSource, catalog, username, password, EncryptConnection, TrustServerCertificate, DefaultConnectTimeoutSeconds);
        }

        /// <summary>
        /// Each call opens a new connection, which the caller must dispose.
        /// </summary>
        private DbConnection OpenConnection()
        {
            return PostgresConnections.Open(ServerConnectionString(ConnectorCatalog, ConnectorUsername, ConnectorPassword));
        }

        /// <summary>
        /// Yields three labelled actions, in order: connect, check or make the tables, then read
        /// the list. Being an iterator, none of them runs until it is enumerated.
        /// </summary>
        protected override IEnumerable<KeyValuePair<string, Action>> ValidationStages(bool createMissing)
        {
            // Opens and disposes a connection only to prove the server and credentials work.
            yield return new KeyValuePair<string, Action>("Connecting to the connector database", () => { using (OpenConnection()) { } });
            yield return new KeyValuePair<string, Action>("Checking the connector database structure", () =>
            {
                using (var c = OpenConnection())
                {
                    // Ensure returns the names of the tables it made. Only when superusers was
                    // just made is CurrentUser inserted, which makes the creator the first
                    // superuser; an existing table gets nothing added.
                    var made = Schema.Ensure(c, Schema.ConnectorTables, createMissing);
                    if (made.Contains("superusers"))
                        Sql.Execute(c, null, "INSERT INTO superusers (username) VALUES (@user)", "@user", Key(CurrentUser));
                }
            });
            // Reading the list also runs the superuser and rights queries for every listed
            // database.
            yield return new KeyValuePair<string, Action>("Reading the content database list", () => GetContentDatabases());
        }

        /// <summary>
        /// For example, " Alice " becomes "alice" and null becomes "".
        /// </summary>
        private static string Key(string username) { return (username ?? "").Trim().ToLowerInvariant(); }

        private List<ContentDBQLDBRecord> Records(string where, params object[] args)
        {
            using (var c = OpenConnection())
            {
                // The where text is appended straight after the table name; rows come back ordered
                // by title, then db_id.
                return Sql.Rows(c, null, "SELECT db_id, catalog, data_source, username, password, title, description FROM content_databases" + where + " ORDER BY title, db_id", args)
                    .Select(r => new ContentDBQLDBRecord
                    {
                        DBId = Sql.Int(r, "db_id"),
                        Catalog = Sql.Text(r, "catalog"),
                        DataSource = Sql.Text(r, "data_source"),
                        Username = Sql.Text(r, "username"),
                        Password = Sql.Text(r, "password"),
                        Title = Sql.Text(r, "title"),
                        Description = Sql.Text(r, "description")
                    }).ToList();
            }
        }

        /// <summary>
        /// Only builds the object; no connection is opened.
        /// </summary>
        private SQLContentDatabase Open(ContentDBQLDBRecord record, DatabaseAccessRights rights)
        {
            return new SQLContentDatabase(this, record, rights);
        }

        /// <summary>Every content database the connector lists, whatever the user's rights.</summary>
        public ReadOnlyCollection<SQLContentDatabase> GetContentDatabases()
        {
            // Each record costs a superuser query and, for non-superusers, a rights query, each on
            // its own connection, so n databases can open up to 2n+1 connections.
            return Records("").Select(r => Open(r, GetUserAccessRights(CurrentUser, r.DBId))).ToList().AsReadOnly();
        }

        /// <summary>The content databases the current user has any rights on.</summary>
        public AccessibleContentDatabases GetAccessibleContentDatabases()
        {
            // Superusers see every database, since their rights are never None.
            return new AccessibleContentDatabases(GetContentDatabases().Where(d => d.AccessRights != DatabaseAccessRights.None).ToList());
        }

        /// <summary>The content database of that catalog, with the current user's rights; null when not listed.</summary>
        public SQLContentDatabase GetContentDatabase(string catalog)
        {
            // A null catalog is looked up as an empty string. When several rows share the catalog,
            // the first in title order is used.
            var record = Records(" WHERE catalog = @catalog", "@catalog", catalog ?? "").FirstOrDefault();
            return record == null ? null : Open(record, GetUserAccessRights(CurrentUser, record.DBId));
        }

        public bool IsSuperuser(string username)
        {
            using (var c = OpenConnection())
                return Convert.ToInt32(Sql.Scalar(c, null, "SELECT COUNT(*) FROM superusers WHERE username = @user", "@user", Key(username))) > 0;
        }

        /// <summary>A user's rights on a content database: Superuser for superusers, else those granted (None when none).</summary>
        public DatabaseAccessRights GetUserAccessRights(string username, int dbId)
        {
            // Superusers get Superuser on every database without a user_rights lookup.
            if (IsSuperuser(username)) return DatabaseAccessRights.Superuser;
            using (var c = OpenConnection())
            {
                // No row gives null, which means None. A stored value is cast directly; for
                // example, 2 gives ReadWrite.
                object v = Sql.Scalar(c, null, "SELECT rights FROM user_rights WHERE username = @user AND db_id = @db", "@user", Key(username), "@db", dbId);
                return v == null ? DatabaseAccessRights.None : (DatabaseAccessRights)Convert.ToInt32(v);
            }
        }

        /// <summary>Grants a user rights on a content database (None takes them away).</summary>
        internal void SetUserAccessRights(string username, int dbId, DatabaseAccessRights rights)
        {
            using (var c = OpenConnection())
            {
                // None deletes the row. Any other value is upserted: PostgreSQL's ON CONFLICT
                // needs a unique constraint on (username, db_id) to update the existing row.
                if (rights == DatabaseAccessRights.None)
                    Sql.Execute(c, null, "DELETE FROM user_rights WHERE username = @user AND db_id = @db", "@user", Key(username), "@db", dbId);
                else
                    Sql.Execute(c, null, "INSERT INTO user_rights (username, db_id, rights) VALUES (@user, @db, @rights) ON CONFLICT (username, db_id) DO UPDATE SET rights = excluded.rights",
                        "@user", Key(username), "@db", dbId, "@rights", (int)rights);
            }
        }

        /// <summary>
        /// Makes a content database on the server: creates the catalog (as the given connector
        /// user), makes its tables as the content user, lists it in the connector and makes the
        /// current user its administrator.
        /// </summary>
        public void MakeContentDatabase(string connectorUsername, string connectorPassword, string catalog, string contentUsername, string contentPassword, string title, string description)
        {
            // Both checks run before anything on the server changes.
            if (string.IsNullOrWhiteSpace(catalog)) throw new ArgumentException("A content database needs a catalog name.", nameof(catalog));
            if (GetContentDatabase(catalog) != null) throw new InvalidOperationException("The connector already lists a content database named " + catalog + ".");

            // Connects to the connector catalog with the given credentials rather than the stored
            // ones. PostgreSQL cannot run CREATE DATABASE inside a transaction, so none is used.
            // The quoted name cannot be a parameter and keeps its case.
            using (var c = PostgresConnections.Open(ServerConnectionString(ConnectorCatalog, connectorUsername, connectorPassword)))
                Sql.Execute(c, null, "CREATE DATABASE " + PostgresConnections.QuoteIdentifier(catalog));

            // A second connection, to the new catalog as the content user, makes all content
            // tables and stores the title, which defaults to the catalog name.
            using (var c = PostgresConnections.Open(ServerConnectionString(catalog, contentUsername, contentPassword)))
            {
                Schema.Ensure(c, Schema.ContentTables, true);
                Sql.Execute(c, null, "INSERT INTO course_info (name, value) VALUES ('title', @title)", "@title", title ?? catalog);
            }

            // The id is found and inserted in one transaction; disposing it without Commit would
            // roll the insert back.
            int dbId;
            using (var c = OpenConnection())
            using (var t = c.BeginTransaction())
            {
                dbId = Convert.ToInt32(Sql.Scalar(c, t, "SELECT COALESCE(MAX(db_id), 0) + 1 FROM content_databases"));
                Sql.Execute(c, t, "INSERT INTO content_databases (db_id, catalog, data_source, username, password, title, description) VALUES (@db, @catalog, @source, @user, @password, @title, @description)",
                    "@db", dbId, "@catalog", catalog, "@source", ConnectorDataSource, "@user", contentUsername, "@password", contentPassword,
                    "@title", title ?? catalog, "@description", description ?? "");
                t.Commit();
            }
            // Runs after the commit, on its own connection, and gives CurrentUser Administrator on
            // the new database.
            SetUserAccessRights(CurrentUser, dbId, DatabaseAccessRights.Administrator);
        }
    }
}
