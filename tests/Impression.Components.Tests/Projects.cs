/*
 * Builds real project databases for the component tests through the same data-layer calls the
 * application uses. NewMdb copies the template file found beside the test binaries into a fresh
 * temporary folder and validates the copy. PostgresProject creates a connector database and one
 * content database on a PostgreSQL server, and its Dispose drops both. AddCourse and
 * SaveProjectProperties take any ContentDatabase, so a test can fill file and SQL projects in the
 * same way. User and Machine are read once and passed to every database and ReferenceManager the
 * tests build, so all of them carry one identity.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Impression.DB;
using Impression.Persistence;
using Npgsql;

namespace Impression.Components.Tests
{
    /// <summary>Project databases made through the data layer as the program makes them.</summary>
    internal static class Projects
    {
        /// <summary>
        /// Read once per process, so every project and manager in a test run uses the same user and
        /// machine name.
        /// </summary>
        internal static readonly string User = Environment.UserName;
        internal static readonly string Machine = Environment.MachineName;

        /// <summary>A new .mdb project: a copy of the shipped template, validated.</summary>
        internal static MDBContentDatabase NewMdb()
        {
            // Each call gets its own GUID folder, so project files of different tests never share
            // a path.
            string path = Path.Combine(Path.GetTempPath(), "impression-components-tests", Guid.NewGuid().ToString("N"), "Project.mdb");
            // File.Copy does not create missing folders, so the directory is made first.
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.Copy(Path.Combine(AppContext.BaseDirectory, "impressionMDB.template"), path);
            MDBContentDatabase db = new MDBContentDatabase(path, User, Machine);
            // The copy is validated before it is returned, so callers get a project that has
            // already passed the data layer's checks.
            db.Validate(true);
            return db;
        }

        /// <summary>
        /// Saves a course (title, identifier C1) of one group "Unit 1" holding one lesson per title,
        /// each with one storyboard, and returns the lessons.
        /// </summary>
        internal static List<Lesson> AddCourse(ContentDatabase db, string title, params string[] lessonTitles)
        {
            // Only the title and identifier are overwritten; every other field keeps what the
            // database returned.
            CourseDescription course = db.Course.GetCourseDescription(true);
            course.Title = title;
            course.Identifier = "C1";
            LessonDescription group = new LessonDescription("Unit 1", "U1", LessonTypes.Group);
            course.LessonDescriptions.Add(group);
            // The group becomes a top-level entry of the course map, and each lesson is hung under
            // it with AppendChild, giving a two-level tree.
            course.Map.Append(group.LessonID);

            Dictionary<string, Lesson> lessons = new Dictionary<string, Lesson>();
            for (int i = 0; i < lessonTitles.Length; i++)
            {
                // Identifiers are numbered from 1: for the titles "One" and "Two" the lessons get
                // L1 and L2.
                LessonDescription ld = new LessonDescription(lessonTitles[i], "L" + (i + 1), LessonTypes.Lesson);
                course.LessonDescriptions.Add(ld);
                course.Map.AppendChild(group.LessonID, ld.LessonID);
                // The lesson takes the description's title, identifier and LessonID, so the saved
                // lesson and its course entry refer to each other.
                Lesson lesson = new Lesson(ld.Title, ld.Identifier, ld.LessonID, Guid.NewGuid().ToString(), true);
                Storyboard sb = new Storyboard { Title = "Welcome", SBType = "title" };
                lesson.Storyboards.Add(sb);
                // The storyboard is put in the lesson and also appended to the default map.
                lesson.Maps.DefaultMap.Append(sb);
                // Keyed by LessonID, the key SaveEditorChanges receives for each lesson.
                lessons.Add(ld.LessonID, lesson);
            }
            // The course and all its lessons are written in this one call.
            db.Course.SaveEditorChanges(null, course, lessons);
            return lessons.Values.ToList();
        }

        /// <summary>
        /// Read-modify-write of one section: the existing section is fetched, or a new empty one
        /// named after it is used when there is none, one value is set, and the whole property set
        /// is saved back, so other sections are kept.
        /// </summary>
        internal static void SaveProjectProperties(ContentDatabase db, string section, string name, object value)
        {
            PersistedPropertiesCollection project = db.Course.GetProjectProperties();
            PersistedPropertiesCollection ppc = project.GetPPC(section, new PersistedPropertiesCollection(section));
            ppc.SetValue(name, value);
            project.SetPPC(section, ppc, EncodingTypes.None);
            db.Course.SaveProjectProperties(project);
        }
    }

    /// <summary>
    /// A SQL project on the PostgreSQL server of IMPRESSION_PG: a connector database made by the
    /// current user (its first superuser) and one content database; both dropped on Dispose.
    /// </summary>
    internal sealed class PostgresProject : IDisposable
    {
        /// <summary>
        /// Server settings come from the IMPRESSION_PG environment variable; a local server on port
        /// 5432 is used when it is unset.
        /// </summary>
        internal static readonly NpgsqlConnectionStringBuilder Server = new NpgsqlConnectionStringBuilder(
            Environment.GetEnvironmentVariable("IMPRESSION_PG") ?? "Host=127.0.0.1;Port=5432;Username=impression;Password=impression");

        internal static string DataSource { get { return Server.Host + ":" + Server.Port; } }

        /// <summary>
        /// Format N gives 32 lowercase hex digits with no dashes, so each name is unique per
        /// instance and can be pasted unquoted into CREATE and DROP DATABASE.
        /// </summary>
        private readonly string _connector = "components_con_" + Guid.NewGuid().ToString("N");
        private readonly string _catalog = "components_db_" + Guid.NewGuid().ToString("N");

        internal SQLContentDatabase Database { get; private set; }

        /// <summary>
        /// Order matters: the connector database must exist before it is validated, and
        /// MakeContentDatabase must run before GetContentDatabase can open the new catalog.
        /// </summary>
        internal PostgresProject(string title)
        {
            Execute("CREATE DATABASE " + _connector);
            SQLConnectorDatabase connector = new SQLConnectorDatabase(DataSource, _connector, Server.Username, Server.Password, Projects.User, Projects.Machine);
            connector.Validate(true);
            // The server's credentials serve both as the administrative login and as the content
            // database's login.
            connector.MakeContentDatabase(Server.Username, Server.Password, _catalog, Server.Username, Server.Password, title, "components test");
            Database = connector.GetContentDatabase(_catalog);
            Database.Validate(true);
        }

        public void Dispose()
        {
            // Pooled connections into the test databases would keep them in use, so the pools are
            // cleared first, and WITH (FORCE) ends any sessions that remain.
            NpgsqlConnection.ClearAllPools();
            // The content database is dropped before the connector database that it was made
            // through.
            Execute("DROP DATABASE IF EXISTS " + _catalog + " WITH (FORCE)");
            Execute("DROP DATABASE IF EXISTS " + _connector + " WITH (FORCE)");
        }

        private static void Execute(string sql)
        {
            // Each statement runs from the postgres maintenance database, because a database
            // cannot be dropped over a connection to itself.
            NpgsqlConnectionStringBuilder admin = new NpgsqlConnectionStringBuilder(Server.ConnectionString) { Database = "postgres" };
            using (NpgsqlConnection c = new NpgsqlConnection(admin.ConnectionString))
            {
                c.Open();
                using (NpgsqlCommand command = new NpgsqlCommand(sql, c))
                    command.ExecuteNonQuery();
            }
        }
    }
}
