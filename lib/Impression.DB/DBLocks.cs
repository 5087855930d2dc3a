using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data.Common;
using System.Linq;
using Impression.DB.Helpers;
using Impression.Persistence;

namespace Impression.DB
{
    /// <summary>A lock on a lesson or group: who holds it, from which session, of what kind and since when.</summary>
    public class DBLock
    {
        public string LockID { get; internal set; }
        public string LessonID { get; internal set; }
        public LessonLockTypes LockType { get; internal set; }
        public string Username { get; internal set; }
        public string MachineName { get; internal set; }
        public string SessionID { get; internal set; }
        public DateTime LockDate { get; internal set; }

        /// <summary>The database the lock is kept in.</summary>
        public ContentDatabase Database { get; internal set; }

        /// <summary>An edit lock: its holder may write the lesson.</summary>
        public bool IsWriteLock { get { return LockType == LessonLockTypes.EditLesson; } }

        /// <summary>False when the locked lesson or group is no longer in the database.</summary>
        public bool IsValid()
        {
            return Database != null && Database.Lessons.Exists(LessonID);
        }
    }

    /// <summary>The lesson locks of a project database. Session locks are those taken under this
    /// database object's SessionID.</summary>
    public class DBLocks
    {
        private readonly ContentDatabase _db;

        internal DBLocks(ContentDatabase db) { _db = db; }

        private const string Columns = "SELECT lock_id, lesson_id, lock_type, username, machine, session_id, lock_date FROM locks";

        private ReadOnlyCollection<DBLock> Query(string where, params object[] args)
        {
            var rows = _db.Read(c => Sql.Rows(c, null, Columns + where + " ORDER BY lock_date, lock_id", args));
            return rows.Select(r => new DBLock
            {
                LockID = Sql.Text(r, "lock_id"),
                LessonID = Sql.Text(r, "lesson_id"),
                LockType = (LessonLockTypes)Sql.Int(r, "lock_type"),
                Username = Sql.Text(r, "username"),
                MachineName = Sql.Text(r, "machine"),
                SessionID = Sql.Text(r, "session_id"),
                LockDate = Sql.Time(Sql.Text(r, "lock_date")),
                Database = _db
            }).ToList().AsReadOnly();
        }

        /// <summary>Every lock in the database.</summary>
        public ReadOnlyCollection<DBLock> GetLocks() { return Query(""); }

        public ReadOnlyCollection<DBLock> GetLocks(string lessonID) { return Query(" WHERE lesson_id = @id", "@id", lessonID ?? ""); }

        public ReadOnlyCollection<DBLock> GetLocks(string lessonID, LessonLockTypes lockType)
        {
            return Query(" WHERE lesson_id = @id AND lock_type = @type", "@id", lessonID ?? "", "@type", (int)lockType);
        }

        /// <summary>The locks on the items of a course map.</summary>
        public ReadOnlyCollection<DBLock> GetLocks(CourseMap map)
        {
            var ids = new HashSet<string>(map.ToArray(), StringComparer.OrdinalIgnoreCase);
            return GetLocks().Where(l => ids.Contains(l.LessonID)).ToList().AsReadOnly();
        }

        public bool HasLock(string lessonID, LessonLockTypes lockType) { return GetLocks(lessonID, lockType).Count > 0; }

        /// <summary>Locks a lesson for the current user and session.</summary>
        public void AddLock(string lessonID, LessonLockTypes lockType)
        {
            _db.InTransaction((c, t) => Insert(c, t, lessonID, lockType));
        }

        private void Insert(DbConnection c, DbTransaction t, string lessonID, LessonLockTypes lockType)
        {
            Sql.Execute(c, t, "INSERT INTO locks (lock_id, lesson_id, lock_type, username, machine, session_id, lock_date) VALUES (@lock, @id, @type, @user, @machine, @session, @date)",
                "@lock", Guid.NewGuid().ToString(), "@id", lessonID, "@type", (int)lockType, "@user", _db.CurrentUser,
                "@machine", _db.CurrentMachine, "@session", _db.SessionID, "@date", Sql.Time(DateTime.Now));
        }

        public void RemoveLock(DBLock dbLock)
        {
            if (dbLock == null) return;
            _db.InTransaction((c, t) => Sql.Execute(c, t, "DELETE FROM locks WHERE lock_id = @lock", "@lock", dbLock.LockID));
        }

        public ReadOnlyCollection<DBLock> GetSessionLocks(string lessonID)
        {
            return Query(" WHERE lesson_id = @id AND session_id = @session", "@id", lessonID ?? "", "@session", _db.SessionID);
        }

        /// <summary>This session's lock of that kind on the lesson, or null.</summary>
        public DBLock GetSessionLock(string lessonID, LessonLockTypes lockType)
        {
            return GetSessionLocks(lessonID).FirstOrDefault(l => l.LockType == lockType);
        }

        public bool HasSessionLock(string lessonID, LessonLockTypes lockType) { return GetSessionLock(lessonID, lockType) != null; }

        /// <summary>Locks a lesson for this session. A lock of the same kind the session already
        /// holds is replaced (taken anew) with replaceExisting, else kept as it is.</summary>
        public void AddSessionLock(string lessonID, LessonLockTypes lockType, bool replaceExisting)
        {
            _db.InTransaction((c, t) =>
            {
                if (replaceExisting)
                    Sql.Execute(c, t, "DELETE FROM locks WHERE lesson_id = @id AND session_id = @session AND lock_type = @type",
                        "@id", lessonID, "@session", _db.SessionID, "@type", (int)lockType);
                else if (Convert.ToInt32(Sql.Scalar(c, t, "SELECT COUNT(*) FROM locks WHERE lesson_id = @id AND session_id = @session AND lock_type = @type",
                        "@id", lessonID, "@session", _db.SessionID, "@type", (int)lockType)) > 0)
                    return;
                Insert(c, t, lessonID, lockType);
            });
        }

        /// <summary>Releases every lock this session holds on the lesson.</summary>
        public void RemoveSessionLock(string lessonID)
        {
            _db.InTransaction((c, t) => Sql.Execute(c, t, "DELETE FROM locks WHERE lesson_id = @id AND session_id = @session", "@id", lessonID ?? "", "@session", _db.SessionID));
        }

        public void RemoveSessionLock(string lessonID, LessonLockTypes lockType)
        {
            _db.InTransaction((c, t) => Sql.Execute(c, t, "DELETE FROM locks WHERE lesson_id = @id AND session_id = @session AND lock_type = @type",
                "@id", lessonID ?? "", "@session", _db.SessionID, "@type", (int)lockType));
        }
    }
}
