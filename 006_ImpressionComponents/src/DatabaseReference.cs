using System;
using System.Collections.Generic;

using Impression.DB;
using Impression.Persistence;

using Newtonsoft.Json.Linq;

namespace Impression.Components
{
    /// <summary>
    /// A remembered database with its recently used lessons, kept as JSON with its type, title,
    /// location and last access time. The derived classes add what identifies and reopens their
    /// kind of database.
    /// </summary>
    public abstract class DatabaseReference
    {
        protected List<LessonReference> lessonReferences = new List<LessonReference>();

        public abstract DatabaseTypes DatabaseType { get; protected set; }
        public string Title { get; protected set; }

        /// <summary>
        /// Where the database lives: the file of an .mdb project, the server and catalog of a SQL
        /// project.
        /// </summary>
        public string Location { get; protected set; }
        public DateTime LastAccessed { get; protected set; }

        #region Construction

        protected internal DatabaseReference(ContentDatabase database)
        {
            this.DatabaseType = database.DatabaseType;
            this.Title = database.Title;
            SQLContentDatabase sqlDatabase = database as SQLContentDatabase;
            this.Location = (sqlDatabase == null) ? (database as MDBContentDatabase)?.Filename :
                                                    sqlDatabase.ContentDataSource + "\\" + sqlDatabase.ContentCatalog;
            // Made from a live database counts as an access, as for a lesson reference.
            this.LastAccessed = DateTime.Now;
        }

        protected internal DatabaseReference(JObject json)
        {
            this.DatabaseType = (DatabaseTypes)(int)json["databasetype"];
            this.Title = (string)json["title"];
            this.Location = (string)json["location"];
            this.LastAccessed = (DateTime)json["lastaccessed"];

            foreach (JObject lessonEntry in (JArray)json["lessons"])
                lessonReferences.Add(new LessonReference(lessonEntry, this));
        }
        #endregion Construction

        #region Usage

        protected internal virtual JObject ToJson()
        {
            JArray lessons = new JArray();
            foreach (LessonReference lessonReference in lessonReferences)
                lessons.Add(lessonReference.ToJson());

            return new JObject() {
                {"databasetype", (int)DatabaseType},
                {"title", Title},
                {"location", Location},
                {"lastaccessed", LastAccessed},
                {"lessons", lessons}
            };
        }

        protected internal abstract Boolean IsReferenceOf(ContentDatabase database);
        protected internal abstract Boolean IsReferenceOf(DatabaseReference reference);

        public abstract ContentDatabase GetDatabase();

        public List<LessonReference> GetLessonReferences()
        {
            return new List<LessonReference>(lessonReferences);
        }

        /// <summary>
        /// Records the lesson as just used; an earlier reference to the same lesson is replaced, so
        /// each lesson is held once.
        /// </summary>
        public void Add(Lesson lesson)
        {
            Remove(lesson);
            lessonReferences.Add(new LessonReference(lesson, this));
        }

        public void Remove(Lesson lesson)
        {
            lessonReferences.RemoveAll(x => x.IsReferenceOf(lesson, this));
        }

        public void Remove(LessonReference lessonReference)
        {
            lessonReferences.RemoveAll(x => x.IsReferenceOf(lessonReference, lessonReference.DatabaseReference));
        }

        /// <summary>
        /// Takes over the given lesson references in place of its own, so they now point here.
        /// </summary>
        public void ReplaceLessonReferences(List<LessonReference> references)
        {
            lessonReferences = new List<LessonReference>(references);

            foreach (LessonReference lessonReference in lessonReferences)
                lessonReference.DatabaseReference = this;
        }
        #endregion Usage
    }
}
