/*
 * Builds a new project database in a temporary file and locks an id that names no lesson. It then
 * checks that wrapping that lock for the lock manager gives an empty lesson title and still
 * exposes the lock's own id.
 */
using System;
using System.IO;
using Impression.DB;
using ImpressionScribe.Dialogs;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>The lock manager's rows: a lock whose id is no lesson (a group the course editor locked).</summary>
    public sealed class DatabaseLockExTests : IDisposable
    {
        private readonly string _path = Path.Combine(Path.GetTempPath(), "scribe-locks-" + Guid.NewGuid().ToString("N") + ".mdb");

        public void Dispose() { File.Delete(_path); }

        [Fact]
        public void GroupLock_ListsWithEmptyLessonTitle()
        {
            // The temporary file is emptied before the database opens it, and Validate(true) must
            // succeed on it before any lock can be added.
            File.WriteAllBytes(_path, new byte[0]);
            var db = new MDBContentDatabase(_path);
            Assert.True(db.Validate(true));
            db.Locks.AddLock("group-1", LessonLockTypes.Administrator);

            // GetLocks holds the one lock just added, so index 0 is that group lock.
            var row = new DatabaseLockEx(db.Locks.GetLocks()[0]);

            Assert.Equal("", row.LessonTitle);
            Assert.Equal("group-1", row.DatabaseLock.LessonID);
        }
    }
}
