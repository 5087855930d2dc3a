/*
 * Shared helpers for the database tests. NewMdbFile copies the template shipped beside the test
 * assembly into a new temporary folder and returns the copy unvalidated, so each test calls
 * Validate itself. AddCourse writes a course of one group holding one lesson through
 * SaveEditorChanges and returns the lesson.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Impression.DB;
using Impression.Persistence;

namespace Impression.DB.Tests
{
    /// <summary>Makes project databases the way the program does: a copy of the shipped template, validated.</summary>
    internal static class Projects
    {
        internal static string NewMdbFile()
        {
            // A GUID folder per call keeps each test's file apart, while the file name is always
            // Project.mdb.
            string dir = Path.Combine(Path.GetTempPath(), "impression-db-tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            string path = Path.Combine(dir, "Project.mdb");
            File.Copy(Path.Combine(AppContext.BaseDirectory, "impressionMDB.template"), path);
            return path;
        }

        /// <summary>A course of one group holding one lesson (with a storyboard), saved as the course editor saves.</summary>
        internal static Lesson AddCourse(ContentDatabase db, out LessonDescription group)
        {
            CourseDescription course = db.Course.GetCourseDescription(true);
            course.Title = "Safety course";
            group = new LessonDescription("Basics", "G1", LessonTypes.Group);
            var ld = new LessonDescription("Lesson one", "L1", LessonTypes.Lesson);
            course.LessonDescriptions.Add(group);
            course.LessonDescriptions.Add(ld);
            // The group goes at top level and the lesson under it, the structure the course
            // assertions expect.
            course.Map.Append(group.LessonID);
            course.Map.AppendChild(group.LessonID, ld.LessonID);

            var lesson = new Lesson(ld.Title, ld.Identifier, ld.LessonID, Guid.NewGuid().ToString(), true);
            var sb = new Storyboard { Title = "Welcome", SBType = "Text", Category = StoryboardCategories.presentation };
            // The "Hello" text and the course title are values other tests read back.
            sb.Properties.SetString("Text", "Hello");
            lesson.Storyboards.Add(sb);
            lesson.Maps.DefaultMap.Append(sb);
            // No version from GetEditorSnapshot is passed. The dictionary keyed by lesson id
            // supplies the data for the new lesson.
            db.Course.SaveEditorChanges(null, course, new Dictionary<string, Lesson> { { ld.LessonID, lesson } });
            return lesson;
        }
    }
}
