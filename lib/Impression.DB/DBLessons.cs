using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Impression.DB.Helpers;
using Impression.Persistence;

namespace Impression.DB
{
    /// <summary>The lessons of a project database: one row per lesson or group with its
    /// description, properties (XML) and data (the lesson XML, kept exactly as saved).</summary>
    public class DBLessons
    {
        private readonly ContentDatabase _db;

        internal DBLessons(ContentDatabase db) { _db = db; }

        internal const string DescriptionColumns = "SELECT lesson_id, title, identifier, lesson_type, classification FROM lessons";

        internal static LessonDescription Description(Dictionary<string, object> row)
        {
            return new LessonDescription(Sql.Text(row, "lesson_id"), Sql.Text(row, "title"), Sql.Text(row, "identifier"),
                (LessonTypes)Sql.Int(row, "lesson_type"), Sql.Text(row, "classification"));
        }

        internal static void WriteDescription(DbConnection c, DbTransaction t, LessonDescription ld)
        {
            Sql.Execute(c, t,
                "INSERT INTO lessons (lesson_id, title, identifier, lesson_type, classification, properties, data, modified) " +
                "VALUES (@id, @title, @identifier, @type, @classification, '', '', @modified) " +
                "ON CONFLICT (lesson_id) DO UPDATE SET title = excluded.title, identifier = excluded.identifier, lesson_type = excluded.lesson_type, classification = excluded.classification",
                "@id", ld.LessonID, "@title", ld.Title, "@identifier", ld.Identifier, "@type", (int)ld.LessonType,
                "@classification", ld.Classification, "@modified", Sql.Time(DateTime.Now));
        }

        internal static void WriteData(DbConnection c, DbTransaction t, string lessonID, string dataXml, string propertiesXml)
        {
            string modified = Sql.Time(DateTime.Now);
            if (Sql.Execute(c, t, "UPDATE lessons SET data = @data, properties = @properties, modified = @modified WHERE lesson_id = @id",
                    "@data", dataXml, "@properties", propertiesXml, "@modified", modified, "@id", lessonID) == 0)
            {
                Sql.Execute(c, t, "INSERT INTO lessons (lesson_id, title, identifier, lesson_type, classification, properties, data, modified) " +
                    "VALUES (@id, '', '', @type, '', @properties, @data, @modified)",
                    "@id", lessonID, "@type", (int)LessonTypes.Lesson, "@properties", propertiesXml, "@data", dataXml, "@modified", modified);
            }
        }

        internal static void Delete(DbConnection c, DbTransaction t, string lessonID)
        {
            Sql.Execute(c, t, "DELETE FROM lessons WHERE lesson_id = @id", "@id", lessonID);
            Sql.Execute(c, t, "DELETE FROM locks WHERE lesson_id = @id", "@id", lessonID);
        }

        public bool Exists(string lessonID)
        {
            return _db.Read(c => Convert.ToInt32(Sql.Scalar(c, null, "SELECT COUNT(*) FROM lessons WHERE lesson_id = @id", "@id", lessonID ?? "")) > 0);
        }

        public bool Exists(Lesson lesson) { return lesson != null && Exists(lesson.LessonID); }

        /// <summary>The description of a lesson or group, or null when there is none.
        /// (The flag is kept for callers; every call reads the database.)</summary>
        public LessonDescription GetDescription(string lessonID, bool refresh = false)
        {
            var rows = _db.Read(c => Sql.Rows(c, null, DescriptionColumns + " WHERE lesson_id = @id", "@id", lessonID ?? ""));
            return rows.Count > 0 ? Description(rows[0]) : null;
        }

        /// <summary>Every lesson and group description.</summary>
        public List<LessonDescription> GetDescriptions(bool refresh)
        {
            return _db.Read(c => Sql.Rows(c, null, DescriptionColumns + " ORDER BY title, lesson_id"))
                .Select(Description).ToList();
        }

        /// <summary>The lesson's data as saved ("" when none was saved).</summary>
        public string GetDataXML(string lessonID)
        {
            return _db.Read(c => Sql.Scalar(c, null, "SELECT data FROM lessons WHERE lesson_id = @id", "@id", lessonID ?? "") as string) ?? "";
        }

        /// <summary>The lesson as XML: its saved data, or for a lesson never saved an empty lesson
        /// made from its description. Null when the database has no such lesson.</summary>
        public string GetLessonXML(string lessonID)
        {
            Lesson lesson = GetLesson(lessonID);
            return lesson == null ? null : lesson.ToXmlString(false, false);
        }

        /// <summary>The lesson, or null when the database has none of that id. A lesson that was
        /// added to the course but never saved comes back empty, with its default map. Its
        /// properties are those last saved (SaveProperties may have changed them after the data).</summary>
        public Lesson GetLesson(string lessonID)
        {
            var rows = _db.Read(c => Sql.Rows(c, null, "SELECT lesson_id, title, identifier, lesson_type, classification, properties, data FROM lessons WHERE lesson_id = @id", "@id", lessonID ?? ""));
            if (rows.Count == 0) return null;
            string data = Sql.Text(rows[0], "data");
            Lesson lesson;
            if (!string.IsNullOrWhiteSpace(data)) lesson = Lesson.FromXml(data);
            else
            {
                var ld = Description(rows[0]);
                lesson = new Lesson(ld.Title, ld.Identifier, ld.LessonID, Guid.NewGuid().ToString(), true) { Classification = ld.Classification };
            }
            string properties = Sql.Text(rows[0], "properties");
            if (!string.IsNullOrWhiteSpace(properties)) lesson.Properties = PersistedPropertiesCollection.FromXml(properties);
            return lesson;
        }

        /// <summary>The lesson's properties as last saved (an empty collection when none were).</summary>
        public PersistedPropertiesCollection GetProperties(string lessonID)
        {
            string xml = _db.Read(c => Sql.Scalar(c, null, "SELECT properties FROM lessons WHERE lesson_id = @id", "@id", lessonID ?? "") as string);
            return (string.IsNullOrEmpty(xml) ? null : PersistedPropertiesCollection.FromXml(xml)) ?? new PersistedPropertiesCollection("properties");
        }

        public void SaveProperties(string lessonID, PersistedPropertiesCollection properties)
        {
            _db.InTransaction((c, t) =>
            {
                if (Sql.Execute(c, t, "UPDATE lessons SET properties = @properties, modified = @modified WHERE lesson_id = @id",
                        "@properties", properties.ToXmlString(false), "@modified", Sql.Time(DateTime.Now), "@id", lessonID) == 0)
                    throw new KeyNotFoundException("The database has no lesson " + lessonID + ".");
            });
        }

        /// <summary>Saves lesson data and properties as given (the text is stored exactly).</summary>
        public void SaveData(string lessonID, string dataXml, string propertiesXml)
        {
            _db.InTransaction((c, t) => WriteData(c, t, lessonID, dataXml, propertiesXml));
        }

        /// <summary>Saves a lesson: its data, properties and description (title, identifier,
        /// classification). The data holds the whole lesson, storyboards included.</summary>
        public void SaveData(Lesson lesson, bool saveChildren)
        {
            if (lesson == null) throw new ArgumentNullException(nameof(lesson));
            _db.InTransaction((c, t) =>
            {
                WriteData(c, t, lesson.LessonID, lesson.ToXmlString(false, true), lesson.Properties.ToXmlString(false));
                Sql.Execute(c, t, "UPDATE lessons SET title = @title, identifier = @identifier, classification = @classification WHERE lesson_id = @id",
                    "@title", lesson.Title, "@identifier", lesson.Identifier, "@classification", lesson.Classification, "@id", lesson.LessonID);
            });
        }
    }
}
