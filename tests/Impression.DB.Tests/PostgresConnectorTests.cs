/*
 * Runs connector and content databases against a live PostgreSQL server. The PostgresServer
 * fixture, shared by every test of the class, makes one connector database and hands out fresh
 * catalog names for content databases. It records each name so that Dispose drops them all. The
 * tests validate a connector, create a content database through it, and check listing and access
 * rights. They also check that data written through one connector object reads back through
 * another.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Impression.DB;
using Impression.Persistence;
using Npgsql;
using Xunit;

namespace Impression.DB.Tests
{
    /// <summary>A connector database of its own on the server IMPRESSION_PG names, dropped with its content databases.</summary>
    public sealed class PostgresServer : IDisposable
    {
        private readonly NpgsqlConnectionStringBuilder _server;
        private readonly List<string> _databases = new List<string>();

        public PostgresServer()
        {
            // Connects to the postgres maintenance database because the test databases do not
            // exist yet. Pooling is off so these administrative connections close fully.
            _server = new NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("IMPRESSION_PG")
                ?? "Host=127.0.0.1;Port=5432;Username=impression;Password=impression") { Database = "postgres", Pooling = false };
            DataSource = _server.Host + ":" + _server.Port;
            ConnectorCatalog = NewCatalogName();
            Execute("CREATE DATABASE " + ConnectorCatalog);
        }

        public string DataSource { get; }
        public string ConnectorCatalog { get; }
        public string Username => _server.Username;
        public string Password => _server.Password;

        public string NewCatalogName()
        {
            // A fixed prefix plus twelve lowercase hex characters of a new GUID: only lowercase
            // letters, digits and underscore, so the name needs no quoting in CREATE and DROP. It
            // is recorded before being returned, so Dispose drops it whatever happens later.
            string name = "impr_test_" + Guid.NewGuid().ToString("N").Substring(0, 12);
            _databases.Add(name);
            return name;
        }

        /// <summary>
        /// The user argument is the name the content database records, as the test expecting
        /// "admin" as the lock owner shows.
        /// </summary>
        public SQLConnectorDatabase Connector(string user) => new SQLConnectorDatabase(DataSource, ConnectorCatalog, Username, Password, user, "pc1");

        private void Execute(string sql)
        {
            using (var c = new NpgsqlConnection(_server.ToString()))
            {
                c.Open();
                using (var cmd = new NpgsqlCommand(sql, c)) cmd.ExecuteNonQuery();
            }
        }

        public void Dispose()
        {
            // Clears the pooled connections the code under test left open. WITH (FORCE) also ends
            // any remaining sessions, since PostgreSQL will not drop a database that still has
            // connections. Reverse order drops the content databases before the connector made
            // first.
            NpgsqlConnection.ClearAllPools();
            foreach (var name in Enumerable.Reverse(_databases)) Execute("DROP DATABASE IF EXISTS " + name + " WITH (FORCE)");
        }
    }

    public class PostgresConnectorTests : IClassFixture<PostgresServer>
    {
        private readonly PostgresServer _pg;

        public PostgresConnectorTests(PostgresServer pg) { _pg = pg; }

        [Fact]
        public void ConnectorListsOpensAndCreatesContentDatabases()
        {
            SQLConnectorDatabase connector = _pg.Connector("admin");
            // Validate(true) sets up the connector's tables in the freshly created catalog.
            Assert.True(connector.Validate(true));
            // "Admin" differs in case from the user "admin" and still counts as superuser.
            Assert.True(connector.IsSuperuser("Admin"));
            string catalog = _pg.NewCatalogName();

            connector.MakeContentDatabase(_pg.Username, _pg.Password, catalog, _pg.Username, _pg.Password, "Fire safety", "Course for staff");

            ReadOnlyCollection<SQLContentDatabase> accessible = connector.GetAccessibleContentDatabases();
            SQLContentDatabase listed = Assert.Single(accessible, d => d.ContentCatalog == catalog);
            // The title and description given at creation are listed, and the creating admin has
            // Superuser rights.
            Assert.Equal(("Fire safety", "Course for staff", DatabaseAccessRights.Superuser), (listed.Title, listed.Description, listed.AccessRights));
            List<SQLConnectorDatabase.ContentDBQLDBRecord> records = connector.GetAccessibleContentDatabases();
            Assert.Contains(records, r => r.Catalog == catalog && r.DBId == listed.DBId);

            SQLContentDatabase db = connector.GetContentDatabase(catalog);
            Assert.True(db.Validate(true));
            Assert.Equal(DatabaseTypes.SQL, db.DatabaseType);
            Lesson lesson = Projects.AddCourse(db, out _);
            db.Locks.AddSessionLock(lesson.LessonID, LessonLockTypes.EditLesson, true);
            db.Notes.AddStoryboardNote(lesson.LessonID, lesson.Storyboards.First().SBID, "check wording");

            // A second connector object opens the same catalog. The two content database objects
            // must compare equal, and data written through the first must read back.
            SQLContentDatabase again = _pg.Connector("admin").GetContentDatabase(catalog);
            Assert.Equal(db, again);
            Assert.Equal("Hello", again.Lessons.GetLesson(lesson.LessonID).Storyboards.First().Properties.GetString("Text", ""));
            Assert.Equal("Safety course", again.Course.GetCourseDescription(false).Title);
            Assert.Equal("admin", Assert.Single(again.Locks.GetLocks(lesson.LessonID)).Username);
            Assert.Single(again.Notes.GetStoryboardNotes(lesson.LessonID, lesson.Storyboards.First().SBID));
            // The catalog already exists, so making it again throws InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => connector.MakeContentDatabase(_pg.Username, _pg.Password, catalog, _pg.Username, _pg.Password, "Again", ""));
        }

        [Fact]
        public void UsersWithoutRightsSeeNoDatabases()
        {
            SQLConnectorDatabase admin = _pg.Connector("admin");
            Assert.True(admin.Validate(true));
            string catalog = _pg.NewCatalogName();
            admin.MakeContentDatabase(_pg.Username, _pg.Password, catalog, _pg.Username, _pg.Password, "Private", "");

            SQLConnectorDatabase guest = _pg.Connector("guest");
            // Validate(false) passes because the admin's validation already made the connector
            // tables.
            Assert.True(guest.Validate(false));

            Assert.False(guest.IsSuperuser("guest"));
            Assert.DoesNotContain(guest.GetAccessibleContentDatabases(), d => d.ContentCatalog == catalog);
            // GetContentDatabases lists every database with guest's rights, here None, while the
            // accessible list leaves this one out.
            Assert.Contains(guest.GetContentDatabases(), d => d.ContentCatalog == catalog && d.AccessRights == DatabaseAccessRights.None);
            Assert.Equal(DatabaseAccessRights.None, guest.GetUserAccessRights("guest", guest.GetContentDatabase(catalog).DBId));
        }

        [Fact]
        public void ConnectorFailsValidationWhenTheServerCannotBeReached()
        {
            // Port 1 on the local host is unreachable, so the failed stage must carry an
            // exception.
            var connector = new SQLConnectorDatabase("127.0.0.1:1", _pg.ConnectorCatalog, _pg.Username, _pg.Password);
            Exception failure = null;
            connector.ValidationStageComplete += (s, e) => { if (!e.Success) failure = e.Exception; };

            Assert.False(connector.Validate(true));
            Assert.NotNull(failure);
        }
    }
}
