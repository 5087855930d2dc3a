/*
 * Seeds a new reference manager with the bundled getting-started project. It checks that seeding
 * twice still leaves one reference, and that the referenced database opens, validates and holds
 * the expected first lesson.
 */
using System.Linq;
using Impression.Components;
using Impression.DB;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>The bundled getting-started project (copied beside the tests as it is beside the program).</summary>
    public class GettingStartedProjectTests
    {
        [Fact]
        public void TrySeed_RegistersTheBundledProjectOnce()
        {
            var references = new ReferenceManager("tester", "machine");

            Assert.True(GettingStartedProject.TrySeed(references));
            // A second seed still reports true but must not add a duplicate reference, which
            // Assert.Single below enforces.
            Assert.True(GettingStartedProject.TrySeed(references));

            var reference = Assert.Single(references.GetDatabaseReferences());
            Assert.EndsWith("Getting Started with Impression Scribe.mdb", reference.Location);
        }

        [Fact]
        public void BundledProject_OpensWithItsLesson()
        {
            var references = new ReferenceManager("tester", "machine");
            GettingStartedProject.TrySeed(references);
            // The database is opened from the location the seed registered, not from a path built
            // by the test.
            var db = new MDBContentDatabase(references.GetDatabaseReferences().Single().Location);

            // Validate(false) is used on the bundled file, unlike the Validate(true) that sets up
            // a new empty project in the other tests.
            Assert.True(db.Validate(false));
            var course = db.Course.GetCourseDescription(true);
            // FirstLessonID comes from the course map, and the title is then looked up in the
            // lesson descriptions by that id.
            var lessonId = course.Map.FirstLessonID();
            Assert.Equal("Your First Lesson", course.LessonDescriptions[lessonId].Title);
            Assert.Equal(4, db.Lessons.GetLesson(lessonId).Storyboards.Count);
        }
    }
}
