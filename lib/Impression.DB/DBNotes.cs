/*
 * Reads and writes the notes, change_logs and milestones tables of one ContentDatabase, which each
 * store gets from its internal constructor. Queries go through the database's Read and every write
 * through its InTransaction. New rows get a fresh Guid string as their id, and notes and
 * milestones are also stamped with the database's CurrentUser and the local time. Times are
 * written and read as text through Sql.Time. Change-log rows also get a table-wide sequence
 * number, and reads order by it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Impression.DB.Helpers;
using Impression.Persistence;

namespace Impression.DB
{
    /// <summary>A note left on a storyboard.</summary>
    public class DBStoryboardNote
    {
        /// <summary>
        /// The Guid string given in AddStoryboardNote; RemoveStoryboardNote deletes by it.
        /// </summary>
        public string NoteID { get; internal set; }
        public string LessonID { get; internal set; }
        public string SBID { get; internal set; }
        public string Username { get; internal set; }
        public string MachineName { get; internal set; }
        /// <summary>
        /// Parsed from the text column by Sql.Time. It holds the local time (DateTime.Now) at
        /// insert.
        /// </summary>
        public DateTime Created { get; internal set; }
        public string Note { get; internal set; }

        /// <summary>As the note list shows it: "user (date): text".</summary>
        public override string ToString() { return string.Format("{0} ({1:g}): {2}", Username, Created, Note); }
    }

    /// <summary>Storyboard notes of a project database.</summary>
    public class DBNotes
    {
        private readonly ContentDatabase _db;

        internal DBNotes(ContentDatabase db) { _db = db; }

        /// <summary>The notes on a storyboard, oldest first.</summary>
        public List<DBStoryboardNote> GetStoryboardNotes(string lessonID, string sbid)
        {
            // Null ids become empty strings, so they match only rows stored with empty ids.
            // note_id breaks ties between notes with the same created text; being a random Guid,
            // it gives a stable order but not the insertion order.
            var rows = _db.Read(c => Sql.Rows(c, null, "SELECT note_id, lesson_id, sbid, username, machine, created, note FROM notes WHERE lesson_id = @id AND sbid = @sbid ORDER BY created, note_id",
                "@id", lessonID ?? "", "@sbid", sbid ?? ""));
            return rows.Select(r => new DBStoryboardNote
            {
                NoteID = Sql.Text(r, "note_id"),
                LessonID = Sql.Text(r, "lesson_id"),
                SBID = Sql.Text(r, "sbid"),
                Username = Sql.Text(r, "username"),
                MachineName = Sql.Text(r, "machine"),
                Created = Sql.Time(Sql.Text(r, "created")),
                Note = Sql.Text(r, "note")
            }).ToList();
        }

        /// <summary>Adds a note by the current user.</summary>
        public void AddStoryboardNote(string lessonID, string sbid, string note)
        {
            // Only a null note text becomes empty; lessonID and sbid are passed as given. The time
            // is written through Sql.Time so GetStoryboardNotes can parse it back.
            _db.InTransaction((c, t) => Sql.Execute(c, t,
                "INSERT INTO notes (note_id, lesson_id, sbid, username, machine, created, note) VALUES (@note_id, @id, @sbid, @user, @machine, @created, @note)",
                "@note_id", Guid.NewGuid().ToString(), "@id", lessonID, "@sbid", sbid, "@user", _db.CurrentUser, "@machine", _db.CurrentMachine,
                "@created", Sql.Time(DateTime.Now), "@note", note ?? ""));
        }

        /// <summary>
        /// The delete must match the note's id together with this lesson and storyboard, so a note
        /// passed with another lesson or storyboard removes nothing.
        /// </summary>
        public void RemoveStoryboardNote(string lessonID, string sbid, DBStoryboardNote note)
        {
            // A null note does nothing and opens no transaction.
            if (note == null) return;
            _db.InTransaction((c, t) => Sql.Execute(c, t, "DELETE FROM notes WHERE note_id = @note_id AND lesson_id = @id AND sbid = @sbid",
                "@note_id", note.NoteID, "@id", lessonID ?? "", "@sbid", sbid ?? ""));
        }
    }

    /// <summary>One recorded change to a lesson.</summary>
    public class LessonChangeLogEntry
    {
        /// <summary>
        /// Stored exactly as the caller set it; AppendLessonChangeLogs does not stamp the time.
        /// </summary>
        public DateTime Timestamp { get; set; }
        public string User { get; set; }
        public string ChangeType { get; set; }
        public string PropertyName { get; set; }
        public string Description { get; set; }
        public string StoryboardID { get; set; }
        public string StoryboardIdentifier { get; set; }
        public string StoryboardTitle { get; set; }
    }

    /// <summary>The change logs of the lessons of a project database.</summary>
    public class DBChangeLogs
    {
        private readonly ContentDatabase _db;

        internal DBChangeLogs(ContentDatabase db) { _db = db; }

        /// <summary>Adds entries to the lesson's log, keeping their order.</summary>
        public void AppendLessonChangeLogs(Lesson lesson, List<LessonChangeLogEntry> entries)
        {
            // Throws before any transaction starts.
            if (lesson == null) throw new ArgumentNullException(nameof(lesson));
            // Null or empty entries write nothing.
            if (entries == null || entries.Count == 0) return;
            _db.InTransaction((c, t) =>
            {
                foreach (var e in entries)
                {
                    // The next sequence number is the largest in the whole table plus one, across
                    // all lessons, and is read again for each entry inside the same transaction.
                    // For example, with a table maximum of 7, three entries get 8, 9 and 10, in
                    // list order.
                    int seq = Convert.ToInt32(Sql.Scalar(c, t, "SELECT COALESCE(MAX(seq), 0) + 1 FROM change_logs"));
                    Sql.Execute(c, t,
                        "INSERT INTO change_logs (entry_id, seq, lesson_id, logged, username, change_type, property_name, description, sbid, sb_identifier, sb_title) " +
                        "VALUES (@entry, @seq, @id, @logged, @user, @type, @property, @description, @sbid, @identifier, @title)",
                        "@entry", Guid.NewGuid().ToString(), "@seq", seq, "@id", lesson.LessonID, "@logged", Sql.Time(e.Timestamp),
                        "@user", e.User, "@type", e.ChangeType, "@property", e.PropertyName, "@description", e.Description,
                        "@sbid", e.StoryboardID, "@identifier", e.StoryboardIdentifier, "@title", e.StoryboardTitle);
                }
            });
        }

        /// <summary>The lesson's log in the order it was written.</summary>
        public List<LessonChangeLogEntry> GetLessonChangeLogs(string lessonID)
        {
            // Ordering by seq returns the entries in append order even when their timestamps are
            // out of order. The entry id is not read.
            var rows = _db.Read(c => Sql.Rows(c, null, "SELECT logged, username, change_type, property_name, description, sbid, sb_identifier, sb_title FROM change_logs WHERE lesson_id = @id ORDER BY seq",
                "@id", lessonID ?? ""));
            return rows.Select(r => new LessonChangeLogEntry
            {
                Timestamp = Sql.Time(Sql.Text(r, "logged")),
                User = Sql.Text(r, "username"),
                ChangeType = Sql.Text(r, "change_type"),
                PropertyName = Sql.Text(r, "property_name"),
                Description = Sql.Text(r, "description"),
                StoryboardID = Sql.Text(r, "sbid"),
                StoryboardIdentifier = Sql.Text(r, "sb_identifier"),
                StoryboardTitle = Sql.Text(r, "sb_title")
            }).ToList();
        }
    }

    /// <summary>Milestones: named copies of a lesson as it was at a moment.</summary>
    public class DBMilestones
    {
        private readonly ContentDatabase _db;

        internal DBMilestones(ContentDatabase db) { _db = db; }

        /// <summary>
        /// Stores the lesson as the XML from ToXmlString(false, false), with the current user and
        /// local time. A null title becomes empty.
        /// </summary>
        public void Add(Lesson lesson, string title)
        {
            if (lesson == null) throw new ArgumentNullException(nameof(lesson));
            _db.InTransaction((c, t) => Sql.Execute(c, t,
                "INSERT INTO milestones (milestone_id, lesson_id, title, created, username, data) VALUES (@milestone, @id, @title, @created, @user, @data)",
                "@milestone", Guid.NewGuid().ToString(), "@id", lesson.LessonID, "@title", title ?? "", "@created", Sql.Time(DateTime.Now),
                "@user", _db.CurrentUser, "@data", lesson.ToXmlString(false, false)));
        }
    }
}
