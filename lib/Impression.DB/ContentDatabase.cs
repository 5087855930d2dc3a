/*
 * Gives a project database its user, machine and session, and hands out course, lesson, lock,
 * note, change-log and milestone stores that are created on first use and bound to this object.
 * The stores reach the database through Read and InTransaction, which open a new connection for
 * every call and dispose it afterwards. Validation runs three stages in order: connect, check or
 * create the schema, then read the course. Two objects are equal when they have the same concrete
 * type and the same Identity, compared ignoring case.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using Impression.Database;
using Impression.DB.Helpers;

namespace Impression.DB
{
    /// <summary>
    /// A project ("content") database: the course, its lessons, locks, storyboard notes, lesson
    /// change logs and milestones. The stores open a connection for each call, so one object can
    /// be used from worker threads.
    /// </summary>
    public abstract class ContentDatabase : ValidatedDatabase
    {
        private DBCourse _course;
        private DBLessons _lessons;
        private DBLocks _locks;
        private DBNotes _notes;
        private DBChangeLogs _changeLogs;
        private DBMilestones _milestones;

        protected ContentDatabase(string currentUser, string currentMachine)
        {
            // A null or empty argument falls back to the system's value, and the same holds for
            // the machine below.
            CurrentUser = string.IsNullOrEmpty(currentUser) ? SystemInformation.CurrentUser : currentUser;
            CurrentMachine = string.IsNullOrEmpty(currentMachine) ? SystemInformation.MachineName : currentMachine;
            SessionID = SystemInformation.SessionID;
        }

        public string CurrentUser { get; protected set; }
        public string CurrentMachine { get; protected set; }

        /// <summary>The session the locks of this program are taken under.</summary>
        public string SessionID { get; set; }

        public abstract string Title { get; }
        public abstract DatabaseTypes DatabaseType { get; }
        public abstract DatabaseAccessRights AccessRights { get; }

        /// <summary>True when the user's rights are at least those asked for.</summary>
        public bool HasAccessRights(DatabaseAccessRights rights) { return AccessRights >= rights; }

        /// <summary>
        /// Each store is built on first access and then reused, so every caller shares the same
        /// store object.
        /// </summary>
        public DBCourse Course { get { return _course ?? (_course = new DBCourse(this)); } }
        public DBLessons Lessons { get { return _lessons ?? (_lessons = new DBLessons(this)); } }
        public DBLocks Locks { get { return _locks ?? (_locks = new DBLocks(this)); } }
        public DBNotes Notes { get { return _notes ?? (_notes = new DBNotes(this)); } }
        public DBChangeLogs ChangeLogs { get { return _changeLogs ?? (_changeLogs = new DBChangeLogs(this)); } }
        public DBMilestones Milestones { get { return _milestones ?? (_milestones = new DBMilestones(this)); } }

        /// <summary>An open connection to the database.</summary>
        protected internal abstract DbConnection OpenConnection();

        /// <summary>What tells two objects of one database apart from others (path, server and catalog).</summary>
        protected abstract string Identity { get; }

        public override bool Equals(object obj)
        {
            var other = obj as ContentDatabase;
            // The type check keeps two different subclasses apart even when their Identity strings
            // match, for example "C:\A.db" and "c:\a.db" under two providers.
            return other != null && other.GetType() == GetType() && string.Equals(other.Identity, Identity, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Uses the same case-insensitive comparer as Equals so equal objects hash alike; a null
        /// Identity hashes as "".
        /// </summary>
        public override int GetHashCode() { return StringComparer.OrdinalIgnoreCase.GetHashCode(Identity ?? ""); }

        protected override IEnumerable<KeyValuePair<string, Action>> ValidationStages(bool createMissing)
        {
            // Opens and disposes a connection only to prove that one can be made.
            yield return new KeyValuePair<string, Action>("Connecting to the database", () => { using (OpenConnection()) { } });
            yield return new KeyValuePair<string, Action>("Checking the database structure", () =>
            {
                using (var c = OpenConnection()) Schema.Ensure(c, Schema.ContentTables, createMissing);
            });
            // Reading the course last depends on the tables checked in the stage before it.
            yield return new KeyValuePair<string, Action>("Reading the course", () => Course.GetCourseDescription(false));
        }

        /// <summary>The next number of the database's counter (1, 2, ...), unique across users.</summary>
        public int GetNextAutonumber() { return NextCounter("autonumber"); }

        internal int NextCounter(string name)
        {
            return InTransaction((c, t) =>
            {
                // On the first call for a name the update touches no row, so the insert stores 1
                // and the select returns 1. The next call updates the value to 2. The transaction
                // keeps the three steps together.
                if (Sql.Execute(c, t, "UPDATE autonumbers SET value = value + 1 WHERE name = @name", "@name", name) == 0)
                    Sql.Execute(c, t, "INSERT INTO autonumbers (name, value) VALUES (@name, 1)", "@name", name);
                return Convert.ToInt32(Sql.Scalar(c, t, "SELECT value FROM autonumbers WHERE name = @name", "@name", name));
            });
        }

        internal T Read<T>(Func<DbConnection, T> read)
        {
            // The delegate must finish reading before it returns, because the connection is
            // disposed right after.
            using (var c = OpenConnection()) return read(c);
        }

        internal T InTransaction<T>(Func<DbConnection, DbTransaction, T> work)
        {
            using (var c = OpenConnection())
            using (var t = c.BeginTransaction())
            {
                // If work throws, Commit is skipped and the transaction is disposed uncommitted,
                // so none of its changes are kept.
                T result = work(c, t);
                t.Commit();
                return result;
            }
        }

        internal void InTransaction(Action<DbConnection, DbTransaction> work)
        {
            // Routes through the generic overload with a dummy result so both overloads share one
            // commit path.
            InTransaction<bool>((c, t) => { work(c, t); return true; });
        }
    }
}
