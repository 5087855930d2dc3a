using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Xml;
using Impression.DB.Helpers;
using Impression.Persistence;

namespace Impression.DB
{
    /// <summary>
    /// The course of a project database: title, identifier and classification, the course map,
    /// the lesson descriptions (one row per lesson or group) and the project properties. Each save
    /// of the course map gives the course a new version, for optimistic saves by the course editor.
    /// </summary>
    public class DBCourse
    {
        /// <summary>A course read together with its version.</summary>
        public class EditorSnapshot
        {
            public CourseDescription Course { get; internal set; }
            public string Version { get; internal set; }
        }

        private readonly ContentDatabase _db;

        internal DBCourse(ContentDatabase db) { _db = db; }

        internal static string GetInfo(DbConnection c, DbTransaction t, string name)
        {
            return Sql.Scalar(c, t, "SELECT value FROM course_info WHERE name = @name", "@name", name) as string;
        }

        internal static void SetInfo(DbConnection c, DbTransaction t, string name, string value)
        {
            Sql.Execute(c, t, "INSERT INTO course_info (name, value) VALUES (@name, @value) ON CONFLICT (name) DO UPDATE SET value = excluded.value",
                "@name", name, "@value", value ?? "");
        }

        /// <summary>The course title stored in the database, or null when none was stored.</summary>
        internal string StoredTitle() { return _db.Read(c => GetInfo(c, null, "title")); }

        public CourseDescription GetCourseDescription() { return GetCourseDescription(true); }

        /// <summary>The course with its map and lesson descriptions; with the project properties when asked.</summary>
        public CourseDescription GetCourseDescription(bool includeProjectProperties)
        {
            return _db.Read(c => ReadCourse(c, null, includeProjectProperties));
        }

        private CourseDescription ReadCourse(DbConnection c, DbTransaction t, bool includeProjectProperties)
        {
            var course = new CourseDescription(GetInfo(c, t, "title") ?? _db.Title, GetInfo(c, t, "identifier") ?? "")
            {
                Classification = GetInfo(c, t, "classification") ?? ""
            };
            string map = GetInfo(c, t, "map");
            if (!string.IsNullOrEmpty(map))
            {
                var doc = new XmlDocument();
                doc.LoadXml(map);
                course.Map = CourseMap.FromXml(doc.DocumentElement);
            }
            foreach (var row in Sql.Rows(c, t, DBLessons.DescriptionColumns + " ORDER BY lesson_id"))
                course.LessonDescriptions.Add(DBLessons.Description(row));
            if (includeProjectProperties) course.ProjectProperties = ReadProjectProperties(c, t);
            return course;
        }

        public CourseMap GetCourseMap() { return GetCourseDescription(false).Map; }

        public EditorSnapshot GetEditorSnapshot()
        {
            return _db.InTransaction((c, t) => new EditorSnapshot { Course = ReadCourse(c, t, false), Version = GetInfo(c, t, "version") ?? "" });
        }

        /// <summary>
        /// Saves what the course editor changed: the course title, identifier and classification,
        /// the map, the descriptions of the mapped items and
        /// the lessons added (with their data). Items no longer in the map are deleted with their
        /// data. The version given must still be the stored one (null skips the check); the new
        /// version is returned.
        /// </summary>
        public string SaveEditorChanges(string version, CourseDescription course, Dictionary<string, Lesson> addedLessons)
        {
            if (course == null) throw new ArgumentNullException(nameof(course));
            return _db.InTransaction((c, t) =>
            {
                string stored = GetInfo(c, t, "version") ?? "";
                if (version != null && version != stored)
                    throw new DBConcurrencyException("The course was changed by someone else since it was opened. Reopen the course editor and make the changes again.");

                var mapped = new HashSet<string>(course.Map.ToArray(), StringComparer.OrdinalIgnoreCase);
                foreach (var row in Sql.Rows(c, t, "SELECT lesson_id FROM lessons"))
                {
                    string id = Sql.Text(row, "lesson_id");
                    if (!mapped.Contains(id)) DBLessons.Delete(c, t, id);
                }
                foreach (var id in mapped)
                {
                    LessonDescription ld = course.LessonDescriptions[id];
                    if (ld == null) continue;
                    DBLessons.WriteDescription(c, t, ld);
                    Lesson lesson;
                    if (addedLessons != null && addedLessons.TryGetValue(id, out lesson) && lesson != null)
                        DBLessons.WriteData(c, t, lesson.LessonID, lesson.ToXmlString(false, true), lesson.Properties.ToXmlString(false));
                }
                SetInfo(c, t, "title", course.Title);
                SetInfo(c, t, "identifier", course.Identifier);
                SetInfo(c, t, "classification", course.Classification);
                var doc = new XmlDocument();
                SetInfo(c, t, "map", course.Map.ToXml(doc).OuterXml);
                string next = Guid.NewGuid().ToString();
                SetInfo(c, t, "version", next);
                return next;
            });
        }

        private static PersistedPropertiesCollection ReadProjectProperties(DbConnection c, DbTransaction t)
        {
            string xml = GetInfo(c, t, "properties");
            return (string.IsNullOrEmpty(xml) ? null : PersistedPropertiesCollection.FromXml(xml)) ?? new PersistedPropertiesCollection("properties");
        }

        /// <summary>The project's settings (an empty collection named "properties" when none were saved).</summary>
        public PersistedPropertiesCollection GetProjectProperties() { return _db.Read(c => ReadProjectProperties(c, null)); }

        public string GetProjectPropertiesXML() { return _db.Read(c => GetInfo(c, null, "properties")) ?? ""; }

        public void SaveProjectProperties(PersistedPropertiesCollection properties)
        {
            if (properties == null) throw new ArgumentNullException(nameof(properties));
            _db.InTransaction((c, t) => SetInfo(c, t, "properties", properties.ToXmlString(false)));
        }
    }
}
