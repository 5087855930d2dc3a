/*
 * Checks how Detokenizer expands %NAME% tokens for one lesson of a course built by
 * Projects.AddCourse. The assertions expect that course to have identifier C1 and the lesson L1,
 * under a parent and top title of Unit 1. Each test builds a fresh database through ForFirstLesson
 * and then checks one output form: plain strings, file names, folder paths, package manifests,
 * metadata, or the token set XmlFormatter adds to a lesson. The titles hold a colon and a slash,
 * which the filename and path forms are expected to strip.
 */
using System.IO;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using Xunit;

namespace Impression.Components.Tests
{
    public class DetokenizerTests
    {
        /// <summary>
        /// Returns a Detokenizer for the first lesson AddCourse returns. It also hands back that
        /// lesson and its database for tests that must change or query them.
        /// </summary>
        static Detokenizer ForFirstLesson(out Lesson lesson, out MDBContentDatabase db)
        {
            db = Projects.NewMdb();
            lesson = Projects.AddCourse(db, "Safety: Basics", "Fire/Exits")[0];
            return new Detokenizer(lesson.LessonID, db);
        }

        [Fact]
        public void CourseLessonParentAndTopTokensComeFromTheCourseMap()
        {
            Detokenizer detokenizer = ForFirstLesson(out Lesson lesson, out MDBContentDatabase db);

            // Tokens match regardless of case, so %course_identifier% expands like its upper-case
            // form, and MDB_PATH is expected to give the database's directory.
            Assert.Equal("Safety: Basics|C1|Fire/Exits|L1|Unit 1|Unit 1|" + db.DirectoryName,
                         detokenizer.DetokenizeString("%COURSE_TITLE%|%course_identifier%|%LESSON_TITLE%|%LESSON_IDENTIFIER%|%PARENT_TITLE%|%TOP_TITLE%|%MDB_PATH%"));
            // The title path joins the parent title and the lesson title, with the slash of
            // Fire/Exits removed. The path form uses the platform separator and the _FILENAME form
            // uses an underscore.
            Assert.Equal(Path.Combine("Unit 1", "FireExits"), detokenizer.DetokenizeString("%LESSON_TITLE_PATH%"));
            Assert.Equal("Unit 1_FireExits", detokenizer.DetokenizeString("%LESSON_TITLE_PATH_FILENAME%"));
            Assert.Equal(lesson.LessonID, detokenizer.DetokenizeString("%LESSON_ID%"));
        }

        [Fact]
        public void FilenamesLoseSeparatorsAndPathsGetOneBackslashBetweenParts()
        {
            Detokenizer detokenizer = ForFirstLesson(out _, out _);

            // Filename form: "Safety: Basics" loses its colon, "Fire/Exits" loses its slash, and
            // the two trailing spaces are trimmed.
            Assert.Equal("Safety Basics - FireExits.xml", detokenizer.DetokenizeFilename("%COURSE_TITLE% - %LESSON_TITLE%.xml  "));
            // Path form: the leading slash goes and doubled separators collapse to one backslash.
            // A space before a separator and the characters * and ? are dropped, and a null path
            // gives an empty string.
            Assert.Equal(@"out\C1\Safety Basics\data", detokenizer.DetokenizePath(@"/out//%COURSE_IDENTIFIER%/%COURSE_TITLE% \\*data?"));
            Assert.Equal("", detokenizer.DetokenizePath(null));
        }

        [Fact]
        public void ExportTokensExpandIntoEachOtherAndManifestsGetWebPaths()
        {
            Detokenizer detokenizer = ForFirstLesson(out _, out _);
            PersistedPropertiesCollection export = new PersistedPropertiesCollection("export");
            // RootPath holds a course token and DataPath holds %PACKAGE_ROOT_PATH%, so the
            // expected result shows tokens expanding inside other tokens' values.
            export.SetString("RootPath", @"%COURSE_IDENTIFIER%\My Package", EncodingTypes.None);
            export.SetString("DataPath", @"%PACKAGE_ROOT_PATH%\data", EncodingTypes.None);

            detokenizer.AddExportTokens(export);

            Assert.Equal(@"C1\My Package\data", detokenizer.DetokenizeString("%PACKAGE_LESSON_DATA_PATH%"));
            // PACKAGE_LESSON_FILENAME is never set here yet gives lesson.xml. The manifest form
            // turns backslashes into slashes and the space into %20.
            Assert.Equal("C1/My%20Package/data/lesson.xml", detokenizer.DetokenizeManifest("%PACKAGE_LESSON_DATA_PATH%/%PACKAGE_LESSON_FILENAME%"));
        }

        [Fact]
        public void MetadataKeywordsBecomeKeywordElementsAndOneCallSharesOneGuid()
        {
            Detokenizer detokenizer = ForFirstLesson(out Lesson lesson, out MDBContentDatabase db);
            lesson.Properties.SetString("Meta_Keywords", "fire; ;exits", EncodingTypes.None);
            // The lesson is saved and a new Detokenizer is built, so the one under test works from
            // the stored lesson with its keywords.
            db.Lessons.SaveData(lesson, true);
            detokenizer = new Detokenizer(lesson.LessonID, db);

            // The keyword list is split on semicolons and the blank entry between them is dropped.
            // Each remaining word is wrapped in keyword and string elements.
            Assert.Equal("<keyword><string>fire</string></keyword><keyword><string>exits</string></keyword>",
                         detokenizer.DetokenizeMetadata("%META_KEYWORDS%"));
            // Both NEW_GUID tokens of one call get the same value whatever their case, while a
            // second call yields a different one.
            string[] guids = detokenizer.DetokenizeString("%NEW_GUID%|%new_guid%").Split('|');
            Assert.Equal(guids[0], guids[1]);
            Assert.NotEqual(guids[0], detokenizer.DetokenizeString("%NEW_GUID%"));
        }

        [Fact]
        public void LessonTokensAreAddedToTheLessonOnlyWhenTheExportFlagsAskForThem()
        {
            ForFirstLesson(out Lesson lesson, out MDBContentDatabase db);
            // With the project properties as AddCourse left them, no Tokens collection is added.
            XmlFormatter.AddLessonTokensIfNeeded(lesson, db, db.Course.GetProjectProperties());
            Assert.Null(lesson.Properties.GetPPC("Tokens"));

            Projects.SaveProjectProperties(db, "Export", "LessonXMLOutputFlags", (int)XmlOutputFlags.IncludeLessonTokens);
            // Once the Export flags include IncludeLessonTokens, the lesson gains a Tokens
            // collection. It holds the lesson title, the top title, and the course title as
            // DatabaseTitle.
            XmlFormatter.AddLessonTokensIfNeeded(lesson, db, db.Course.GetProjectProperties());

            PersistedPropertiesCollection tokens = lesson.Properties.GetPPC("Tokens");
            Assert.Equal("Fire/Exits", tokens.GetString("LessonTitle", null));
            Assert.Equal("Unit 1", tokens.GetString("TopTitle", null));
            Assert.Equal("Safety: Basics", tokens.GetString("DatabaseTitle", null));
        }
    }
}
