/*
 * Checks IdentifierGenerator, which fills the pattern stored as the project's
 * AutogenIdentifierKey. Each test runs on a fresh one-lesson course whose general
 * SupportsIdentifier flag Generator sets.
 */
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using Xunit;

namespace Impression.Components.Tests
{
    public class IdentifierGeneratorTests
    {
        static IdentifierGenerator Generator(string key, bool supported = true)
        {
            MDBContentDatabase db = Projects.NewMdb();
            Lesson lesson = Projects.AddCourse(db, "Course", "Intro")[0];
            Projects.SaveProjectProperties(db, "general", "SupportsIdentifier", supported);
            Projects.SaveProjectProperties(db, "general", "AutogenIdentifierKey", key);
            return new IdentifierGenerator(lesson, db);
        }

        [Fact]
        public void NumbersFromTheDatabasePaddedToTheTokensWidthWithStoryboardAndLessonTokens()
        {
            IdentifierGenerator generator = Generator("%LESSON_IDENTIFIER%-%autonumber_3%-%SBID%");

            // The _3 suffix pads the number to three digits, and each call takes the next number,
            // 001 then 002. A null storyboard ID leaves %SBID% empty.
            Assert.Equal("L1-001-s7", generator.GetNextIdentifier("s7"));
            Assert.Equal("L1-002-", generator.GetNextIdentifier(null));
        }

        [Fact]
        public void EveryAutonumberTokenOfOneCallTakesTheSameNumber()
        {
            IdentifierGenerator generator = Generator("%AUTONUMBER%/%AUTONUMBER_1%");

            // One call gives both tokens the same number, 1, and a width of 1 adds no padding.
            Assert.Equal("1/1", generator.GetNextIdentifier("x"));
        }

        [Fact]
        public void NoIdentifierUnlessTheProjectSupportsIt()
        {
            // With SupportsIdentifier false the result is an empty string even though a pattern is
            // set.
            Assert.Equal("", Generator("%AUTONUMBER%", false).GetNextIdentifier("x"));
        }
    }
}
