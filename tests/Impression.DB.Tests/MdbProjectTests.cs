/*
 * Exercises the Access-file content database end to end. Each test copies the template into a
 * fresh temporary file and validates it. It then saves through the Course, Lessons, Locks, Notes
 * and ChangeLogs stores and reads the result back. Many reads go through a second
 * MDBContentDatabase opened on the same path, so a pass shows the data reached the file rather
 * than only living in the first object. Validate(true) runs before any save, and
 * EmptyTemplateIsRefusedWhenTablesMayNotBeMade shows that a bare template copy is refused when
 * tables may not be made.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using Impression.DB;
using Impression.Persistence;
using Xunit;

namespace Impression.DB.Tests
{
    public class MdbProjectTests
    {
        [Fact]
        public void NewProjectFromTemplateValidatesAndKeepsProjectProperties()
        {
            string path = Projects.NewMdbFile();
            var db = new MDBContentDatabase(path);
            var stages = new List<string>();
            // Records each stage as "description:success", so the later assertion can require
            // every reported stage to end in ":True".
            db.ValidationStageComplete += (s, e) => stages.Add(e.Description + ":" + e.Success);

            Assert.True(db.Validate(true));
            Assert.True(db.DatabaseValid);
            Assert.All(stages, s => Assert.EndsWith(":True", s));

            // Builds a "properties" collection holding a nested "General" collection,
            // Base64-encoded at both levels, as the project properties are saved.
            var props = new PersistedPropertiesCollection("properties");
            var general = new PersistedPropertiesCollection("General");
            general.SetString("LessonMaps", "Main;Review;", EncodingTypes.Base64);
            props.SetPPC("General", general, EncodingTypes.Base64);
            db.Course.SaveProjectProperties(props);

            // A new object on the same file, so the value must come from disk. Validate(false)
            // passes here because the first validation already made the tables.
            var reopened = new MDBContentDatabase(path);
            Assert.True(reopened.Validate(false));
            // The lookup uses "general" although the collection was saved as "General", so
            // collection names must match without regard to case.
            Assert.Equal("Main;Review;", reopened.Course.GetProjectProperties().GetPPC("general").GetString("LessonMaps", ""));
            // NewMdbFile always names the copy Project.mdb, and the expected title is that name
            // without its extension.
            Assert.Equal("Project", reopened.Title);
        }

        [Fact]
        public void ValidationFailsOnAFileThatIsNoDatabaseAndOnAMissingOne()
        {
            string path = Projects.NewMdbFile();
            // Overwrites the copied template with plain text, so the file exists but cannot open
            // as a database.
            File.WriteAllText(path, "this is not a database file, it only has text in it");
            var db = new MDBContentDatabase(path);
            Exception failure = null;
            // Keeps the exception of a failed stage, so the test can require validation to report
            // why it failed and not just return false.
            db.ValidationStageComplete += (s, e) => { if (!e.Success) failure = e.Exception; };

            Assert.False(db.Validate(true));
            Assert.NotNull(failure);
            // A path that does not exist must fail too. The next line checks that validation did
            // not create the file, even with tables allowed.
            Assert.False(new MDBContentDatabase(path + ".missing").Validate(true));
            Assert.False(File.Exists(path + ".missing"));
        }

        [Fact]
        public void EmptyTemplateIsRefusedWhenTablesMayNotBeMade()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile());
            // This copy is never validated with true, so its tables are missing and validation
            // with false refuses it.
            Assert.False(db.Validate(false));
        }

        [Fact]
        public void LessonWithStoryboardsMapsAndPropertiesComesBackAsSaved()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile());
            Assert.True(db.Validate(true));
            // AddCourse has already saved this lesson with one Welcome storyboard, so the
            // storyboards added here come after it.
            Lesson lesson = Projects.AddCourse(db, out LessonDescription group);

            // ShortID and Identifier are set so their round trip can be checked. child gets no
            // SBID here, yet its SBID is used below.
            var menu = new Storyboard { Title = "Menu", SBType = "Menu", Category = StoryboardCategories.menu, Identifier = "M1", ShortID = 2 };
            var child = new Storyboard { Title = "Topic", SBType = "Text", Category = StoryboardCategories.layout };
            // An asset with media options: all six values (file, description, source, captions,
            // loop, width) are compared after the reload.
            menu.Properties.SetAsset("Graphic", new AssetData("pic.png", "A picture", "Stock", new MediaOptions { CaptionsFile = "c.vtt", Loop = true, Width = 320 }));
            menu.Properties.SetLocation("Next", new LocationData(child.SBID, "", ""));
            menu.Properties.SetColor("Back", new ColorData(Color.FromArgb(255, 10, 20, 30)), EncodingTypes.Raw);
            menu.Properties.SetBoolean("Shuffle", true);
            menu.Properties.SetInt("Columns", 3);
            var item = new ChildElement("item", "MenuItem");
            // The label holds markup characters, so saving must escape them and reading must
            // restore them exactly.
            item.SetString("Label", "Go <on> & on");
            item.SetRectangle("Dimensions", new Rectangle(1, 2, 30, 40));
            menu.Children.Add(item);
            lesson.Storyboards.Add(menu);
            lesson.Storyboards.Add(child);
            lesson.Maps.DefaultMap.Append(menu);
            // Nests child under menu in the default map, so after the reload ParentOf(child) must
            // give menu.
            lesson.Maps.DefaultMap.AppendChild(menu.SBID, child.SBID);
            // A second map, so two maps are expected back.
            lesson.Maps.Add(new LessonMap("Review"));
            lesson.Properties.SetString("Author", "Ann");
            db.Lessons.SaveData(lesson, true);

            // Reads through a new object on the same file, so nothing comes from the lesson still
            // held in memory.
            Lesson back = new MDBContentDatabase(db.Filename).Lessons.GetLesson(lesson.LessonID);

            // Three storyboards: Welcome from AddCourse plus menu and child, with the default map
            // keeping the order Welcome, menu, child.
            Assert.Equal(3, back.Storyboards.Length);
            Assert.Equal(new[] { lesson.Storyboards.First().SBID, menu.SBID, child.SBID }, back.Maps.DefaultMap.ToArray());
            Assert.Equal(menu.SBID, back.Maps.DefaultMap.ParentOf(child.SBID));
            Assert.Equal(2, back.Maps.Length);
            Storyboard m = back.Storyboards[menu.SBID];
            Assert.Equal(StoryboardCategories.menu, m.Category);
            Assert.Equal(2, m.ShortID);
            // Property names are looked up without regard to case: "graphic" finds the asset saved
            // as "Graphic".
            AssetData asset = m.Properties.GetAsset("graphic", null);
            Assert.Equal(("pic.png", "A picture", "Stock", "c.vtt", true, 320), (asset.Filename, asset.Description, asset.Source, asset.MediaOptions.CaptionsFile, asset.MediaOptions.Loop, asset.MediaOptions.Width));
            Assert.Equal(child.SBID, m.Properties.GetLocation("Next", null).StartPoint);
            // RGB 10, 20, 30 in hex is 0A, 14, 1E, and the alpha of 255 does not appear in the
            // HTML string.
            Assert.Equal("#0A141E", m.Properties.GetColor("Back", null).HTMLString);
            Assert.True(m.Properties.GetBoolean("Shuffle"));
            Assert.Equal(3, m.Properties.GetInt("Columns", 0));
            ChildElement ce = m.Children[0];
            Assert.Equal((item.ID, "MenuItem", "Go <on> & on"), (ce.ID, ce.ElementType, ce.GetString("Label", "")));
            Assert.Equal(new Rectangle(1, 2, 30, 40), ce.GetRectangle("Dimensions", Rectangle.Empty));
            Assert.Equal("Ann", back.Properties.GetString("author", ""));

            // The course is read through db, as AddCourse saved it: group at top level, the lesson
            // under it.
            CourseDescription course = db.Course.GetCourseDescription(false);
            Assert.Equal("Safety course", course.Title);
            Assert.Equal(group.LessonID, course.Map.ParentOf(lesson.LessonID));
            // A top-level entry reports "" as its parent, not null.
            Assert.Equal("", course.Map.ParentOf(group.LessonID));
            Assert.Equal(LessonTypes.Group, course.LessonDescriptions[group.LessonID].LessonType);
        }

        [Fact]
        public void SavedLessonTextIsStoredExactlyAndRead()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile());
            db.Validate(true);
            Lesson lesson = Projects.AddCourse(db, out _);
            // The XML is built once and saved as is, so reading it back must give the identical
            // string and not a reformatted one.
            string xml = lesson.ToXmlString(true, updateObjectIDs: true);

            db.Lessons.SaveData(lesson.LessonID, xml, lesson.Properties.ToXmlString(true));

            Assert.True(db.Lessons.Exists(lesson.LessonID));
            Assert.Equal(xml, db.Lessons.GetDataXML(lesson.LessonID));
            // An unknown lesson id yields null rather than an exception.
            Assert.Null(db.Lessons.GetLesson("no such lesson"));
        }

        [Fact]
        public void PropertiesSavedAfterTheDataShowInTheLesson()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile());
            db.Validate(true);
            Lesson lesson = Projects.AddCourse(db, out _);
            // The properties are read from the store, not taken from the in-memory lesson, then
            // changed and saved on their own.
            PersistedPropertiesCollection props = db.Lessons.GetProperties(lesson.LessonID);
            props.SetString("PackagedBy", "packager");

            db.Lessons.SaveProperties(lesson.LessonID, props);

            // Saving properties alone updates the lesson's properties and leaves the storyboard
            // data saved by AddCourse in place.
            Assert.Equal("packager", db.Lessons.GetLesson(lesson.LessonID).Properties.GetString("PackagedBy", ""));
            Assert.Equal("Hello", db.Lessons.GetLesson(lesson.LessonID).Storyboards.First().Properties.GetString("Text", ""));
            // An id with no saved lesson throws KeyNotFoundException instead of creating an entry.
            Assert.Throws<KeyNotFoundException>(() => db.Lessons.SaveProperties("unknown", props));
        }

        [Fact]
        public void CourseSaveFromAStaleSnapshotIsRefusedAndDroppedItemsAreDeleted()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile());
            db.Validate(true);
            Lesson lesson = Projects.AddCourse(db, out LessonDescription group);
            // Both snapshots are taken before any change, so they carry the same version.
            DBCourse.EditorSnapshot first = db.Course.GetEditorSnapshot();
            DBCourse.EditorSnapshot second = db.Course.GetEditorSnapshot();

            // The lesson leaves the course map and no Lesson is passed for it, so the save must
            // delete its stored data while the group, still mapped, stays.
            first.Course.Map.Remove(lesson.LessonID, true);
            // The save returns a new version, which makes the version both snapshots hold stale.
            string version = db.Course.SaveEditorChanges(first.Version, first.Course, new Dictionary<string, Lesson>());

            Assert.NotEqual(first.Version, version);
            Assert.False(db.Lessons.Exists(lesson.LessonID));
            Assert.True(db.Lessons.Exists(group.LessonID));
            // second still holds the old version, so its save must be refused with
            // DBConcurrencyException.
            Assert.Throws<DBConcurrencyException>(() => db.Course.SaveEditorChanges(second.Version, second.Course, null));
        }

        [Fact]
        public void LocksAreTakenAndReleasedPerSession()
        {
            string path = Projects.NewMdbFile();
            var mine = new MDBContentDatabase(path, "ann", "pc1");
            mine.Validate(true);
            Lesson lesson = Projects.AddCourse(mine, out _);
            // Same file with another user and machine. The SessionID is replaced so the two
            // objects count as separate sessions.
            var theirs = new MDBContentDatabase(path, "bob", "pc2") { SessionID = "other session" };

            // Two session locks of different types on the same lesson, both belonging to mine's
            // session.
            mine.Locks.AddSessionLock(lesson.LessonID, LessonLockTypes.EditLesson, true);
            mine.Locks.AddSessionLock(lesson.LessonID, LessonLockTypes.Editor, false);

            // Seen from the other session, the lesson shows exactly one lock: a valid write lock
            // naming ann and mine's session.
            DBLock held = Assert.Single(theirs.Locks.GetLocks(lesson.LessonID));
            Assert.True(held.IsWriteLock && held.IsValid());
            Assert.Equal(("ann", mine.SessionID), (held.Username, held.SessionID));
            // HasLock sees a lock from any session, while HasSessionLock sees only the caller's
            // own, so theirs gets false.
            Assert.True(theirs.Locks.HasLock(lesson.LessonID, LessonLockTypes.EditLesson));
            Assert.False(theirs.Locks.HasSessionLock(lesson.LessonID, LessonLockTypes.EditLesson));
            Assert.NotNull(mine.Locks.GetSessionLock(lesson.LessonID, LessonLockTypes.EditLesson));

            // Removing from the other session must leave mine's lock in place.
            theirs.Locks.RemoveSessionLock(lesson.LessonID);
            Assert.True(mine.Locks.HasLock(lesson.LessonID, LessonLockTypes.EditLesson));
            // Once mine removes its edit lock, GetLocks with no id is expected to be empty.
            mine.Locks.RemoveSessionLock(lesson.LessonID, LessonLockTypes.EditLesson);
            Assert.Empty(mine.Locks.GetLocks());

            // A plain lock, added outside the session calls, on an id that names no lesson.
            theirs.Locks.AddLock("gone", LessonLockTypes.Administrator);
            DBLock stale = Assert.Single(mine.Locks.GetLocks("gone", LessonLockTypes.Administrator));
            // Mine can list the lock although IsValid reports false, and RemoveLock must still
            // delete it.
            Assert.False(stale.IsValid());
            mine.Locks.RemoveLock(stale);
            Assert.False(mine.Locks.HasLock("gone", LessonLockTypes.Administrator));
        }

        [Fact]
        public void NotesAndChangeLogsKeepTheirOrder()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile(), "ann", "pc1");
            db.Validate(true);
            Lesson lesson = Projects.AddCourse(db, out _);
            string sbid = lesson.Storyboards.First().SBID;

            db.Notes.AddStoryboardNote(lesson.LessonID, sbid, "first");
            db.Notes.AddStoryboardNote(lesson.LessonID, sbid, "second");
            // This list is fetched before the removal, so it still holds both notes. The removal
            // takes the note object itself.
            List<DBStoryboardNote> notes = db.Notes.GetStoryboardNotes(lesson.LessonID, sbid);
            db.Notes.RemoveStoryboardNote(lesson.LessonID, sbid, notes[0]);

            Assert.Equal(new[] { "first", "second" }, notes.Select(n => n.Note));
            Assert.Equal("second", Assert.Single(db.Notes.GetStoryboardNotes(lesson.LessonID, sbid)).Note);
            // A storyboard with no notes gives an empty list, not null.
            Assert.Empty(db.Notes.GetStoryboardNotes(lesson.LessonID, "other"));

            // DateTime equality compares ticks and ignores Kind, so the check below needs the
            // stored clock time to come back unchanged.
            var at = new DateTime(2026, 3, 4, 5, 6, 7, DateTimeKind.Local);
            db.ChangeLogs.AppendLessonChangeLogs(lesson, new List<LessonChangeLogEntry>
            {
                new LessonChangeLogEntry { Timestamp = at, User = "ann", ChangeType = "Edit", PropertyName = "Text", StoryboardID = sbid, StoryboardTitle = "Welcome" },
                new LessonChangeLogEntry { Timestamp = at, User = "ann", ChangeType = "Delete", Description = "removed" }
            });
            List<LessonChangeLogEntry> log = db.ChangeLogs.GetLessonChangeLogs(lesson.LessonID);

            // Entries come back in the order they were appended.
            Assert.Equal(new[] { "Edit", "Delete" }, log.Select(e => e.ChangeType));
            Assert.Equal((at, "Text", sbid, "Welcome"), (log[0].Timestamp, log[0].PropertyName, log[0].StoryboardID, log[0].StoryboardTitle));
            Assert.Empty(db.ChangeLogs.GetLessonChangeLogs("other"));
        }

        [Fact]
        public void AutonumbersCountUp()
        {
            var db = new MDBContentDatabase(Projects.NewMdbFile());
            db.Validate(true);
            // A freshly validated database returns 1, 2 and 3 from three calls, each one more than
            // the last.
            Assert.Equal(new[] { 1, 2, 3 }, new[] { db.GetNextAutonumber(), db.GetNextAutonumber(), db.GetNextAutonumber() });
        }
    }
}
