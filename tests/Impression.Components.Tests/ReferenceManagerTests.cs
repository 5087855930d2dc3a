/*
 * Exercises ReferenceManager, the list of projects and lessons a user has opened, on real file and
 * PostgreSQL projects built by Projects and PostgresProject. The tests check ordering by recency,
 * how a repeated reference is handled, removal, the lock status shown for each lesson, a round
 * trip through ToJsonString and the JSON constructor, and how references to an unreachable server
 * are reported.
 */
using System.Collections.Generic;
using System.Linq;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using Xunit;

namespace Impression.Components.Tests
{
    public class ReferenceManagerTests
    {
        [Fact]
        public void KeepsReordersSavesAndReloadsMdbAndSqlReferencesWithTheirLessons()
        {
            // All work on the SQL project stays inside the using, so its PostgreSQL databases are
            // dropped even when an assertion fails.
            using (PostgresProject sql = new PostgresProject("Server course"))
            {
                MDBContentDatabase first = Projects.NewMdb(), second = Projects.NewMdb();
                Lesson firstLesson = Projects.AddCourse(first, "First course", "Lesson A")[0];
                // The second project gets a course with no lessons, so it is referenced only as a
                // database.
                Projects.AddCourse(second, "Second course");
                Lesson sqlLesson = Projects.AddCourse(sql.Database, "Server course", "Lesson S")[0];

                ReferenceManager manager = new ReferenceManager(Projects.User, Projects.Machine);
                manager.Add(firstLesson, first);
                // A new MDBContentDatabase on the same file stands for opening the project again;
                // the manager is expected to match references by file, not by object.
                manager.Add(new MDBContentDatabase(second.Filename));
                manager.Add(sqlLesson, sql.Database);
                // Opening the first project again puts it on top and keeps its lesson.
                manager.Add(new MDBContentDatabase(first.Filename));

                // The manager is rebuilt from its own JSON, so every following assertion also
                // checks that the data survives serialization.
                ReferenceManager reloaded = new ReferenceManager(manager.ToJsonString(), Projects.User, Projects.Machine);

                List<DatabaseReference> databases = reloaded.GetDatabaseReferences();
                // Most recent first: the adds ran first, second, SQL, then first again, so first
                // is on top, then the SQL project, then second.
                Assert.Equal(new[] { "First course", "Server course", "Second course" }, databases.Select(d => d.Title));
                Assert.Equal(first.Filename, ((MDBDatabaseReference)databases[0]).Filename);
                Assert.Equal(first.Filename, databases[0].Location);
                Assert.Equal(DatabaseTypes.SQL, databases[1].DatabaseType);
                // Lessons are also listed most recent first: Lesson S was added after Lesson A,
                // and reopening the first project without a lesson did not move Lesson A.
                Assert.Equal(new[] { "Lesson S", "Lesson A" }, reloaded.GetLessonReferences().Select(l => l.Title));
                Assert.Equal("First course", reloaded.GetMostRecentlyUsedDatabase().Title);
                // The most recently used lesson is looked up per project; here it is the first
                // project's lesson.
                Assert.Equal(firstLesson.LessonID, reloaded.GetMostRecentlyUsedLesson(first).LessonID);
                // The SQL lesson is read again through the connector the reference remembers.
                Assert.Equal("Welcome", reloaded.GetLessonReferences(databases[1])[0].GetLesson().Storyboards[0].Title);
            }
        }

        [Fact]
        public void ALessonIsHeldOnceAndRemovedAlone()
        {
            MDBContentDatabase db = Projects.NewMdb();
            List<Lesson> lessons = Projects.AddCourse(db, "Course", "One", "Two");
            ReferenceManager manager = new ReferenceManager(Projects.User, Projects.Machine);
            manager.Add(lessons[0], db);
            manager.Add(lessons[1], db);
            // Adding One again keeps a single reference but moves it ahead of Two; otherwise the
            // order would be Two, One.
            manager.Add(lessons[0], db);

            Assert.Equal(new[] { "One", "Two" }, manager.GetLessonReferences(db).Select(l => l.Title));

            // Removing a lesson reference leaves its database and the other lesson in place.
            manager.Remove(manager.GetLessonReferences(db)[0]);
            Assert.Equal(new[] { "Two" }, manager.GetLessonReferences(db).Select(l => l.Title));

            // Removing the database takes its remaining lesson with it, so nothing is left.
            manager.Remove(db);
            Assert.True(manager.IsEmpty);
        }

        [Fact]
        public void LockStatusRanksImpressionOverOtherLocksAndCountsThemAll()
        {
            MDBContentDatabase db = Projects.NewMdb();
            List<Lesson> lessons = Projects.AddCourse(db, "Course", "Edited", "Served", "Free");
            // Edited gets an LMS lock plus a session lock by Impression, Served only a
            // content-server lock, and Free no lock at all.
            db.Locks.AddLock(lessons[0].LessonID, LessonLockTypes.LMS);
            db.Locks.AddSessionLock(lessons[0].LessonID, LessonLockTypes.Impression, true);
            db.Locks.AddLock(lessons[1].LessonID, LessonLockTypes.ContentServer);
            ReferenceManager manager = new ReferenceManager(Projects.User, Projects.Machine);
            foreach (Lesson lesson in lessons)
                manager.Add(lesson, db);

            // Passing true makes the manager fill LockStatus from each lesson's locks in its
            // database.
            Dictionary<string, LessonReferenceLockStatusTypes> status = manager.GetLessonReferences(true).ToDictionary(l => l.Title, l => l.LockStatus);

            // With two locks, one of them Impression's, the status is MultipleImpression and not
            // LMS.
            Assert.Equal(LessonReferenceLockStatusTypes.MultipleImpression, status["Edited"]);
            Assert.Equal(LessonReferenceLockStatusTypes.ContentServer, status["Served"]);
            Assert.Equal(LessonReferenceLockStatusTypes.None, status["Free"]);
        }

        [Fact]
        public void LessonsOfAnUnreachableConnectorAreMarkedError()
        {
            // {0} is filled in with plain Replace, not string.Format, so the other braces of the
            // JSON stay literal.
            string lesson = "{'lessonid':'{0}','title':'{0}','identifier':'','lastaccessed':'2024-01-01T00:00:00'}";
            // Single quotes keep the string readable and are turned into double quotes at the end
            // to give valid JSON. The connector catalog named here does not exist on the server.
            string json = ("{'databases':[{'databasetype':2,'title':'Gone','location':'','lastaccessed':'2024-01-01T00:00:00'," +
                           "'dbid':1,'description':'','contentdatasource':'" + PostgresProject.DataSource + "','contentcatalog':'gone'," +
                           "'contentusername':'nobody','contentpassword':'x','connectordatasource':'" + PostgresProject.DataSource + "'," +
                           "'connectorcatalog':'components_no_such_connector','connectorusername':'nobody','connectorpassword':'x'," +
                           "'lessons':[" + lesson.Replace("{0}", "a") + "," + lesson.Replace("{0}", "b") + "]}]}").Replace('\'', '"');
            ReferenceManager manager = new ReferenceManager(json, Projects.User, Projects.Machine);

            // The failed connection is expected to appear as an Error status on each lesson rather
            // than as an exception.
            Assert.All(manager.GetLessonReferences(true), l => Assert.Equal(LessonReferenceLockStatusTypes.Error, l.LockStatus));
            // No reachable database remains, so there is no most recently used one.
            Assert.Null(manager.GetMostRecentlyUsedDatabase());
        }
    }
}
