using System;
using System.Collections.ObjectModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Threading;

namespace ImpressionScribe
{
    /// <summary>
    /// Represents global state of the application
    /// </summary>
    public class StateData
    {
        /// <summary>
        /// The connection to the content database currently being edited, may be null
        /// </summary>
        private static Impression.DB.ContentDatabase _db = null;
        /// <summary>
        /// The lesson being edited, may be null
        /// </summary>
        private static Impression.Persistence.Lesson _lesson = null;
        /// <summary>
        /// The storyboard being edited, may be null
        /// </summary>
        private static Impression.Persistence.Storyboard _storyboard = null;
        /// <summary>
        /// The properties being edited, may not be null but may be empty collection of properties
        /// </summary>
        private static Impression.Persistence.PersistedPropertiesCollection _projectProps = new Impression.Persistence.PersistedPropertiesCollection("properties");
        /// <summary>
        /// Are contents of the lesson being edited
        /// </summary>
        private static bool _lessonIsEditable = false;
        /// <summary>
        /// Each search word gets added to this list.
        /// </summary>
        public readonly static ObservableCollection<string> PreviousFindSearches = new ObservableCollection<string>();
        /// <summary>
        /// Holds earlier Goto search entries, in the same way as PreviousFindSearches.
        /// </summary>
        public readonly static ObservableCollection<string> PreviousGotoSearches = new ObservableCollection<string>();

        /// <summary>
        /// Returns the database connection, which may be null given no valid database connection exists. Setting it clears the current lesson and storyboard.
        /// </summary>
        public static Impression.DB.ContentDatabase Database
        {
            get
            {
                return _db;
            }
            set
            {
                try
                {
                    // The lesson and storyboard are cleared before the new connection is stored,
                    // so editors detach from objects of the old database and do not ask to save
                    // them.
                    if (Lesson != null)
                        Lesson = null; // force editor NULL - this prevents them requesting a save upon close
                    if (Storyboard != null)
                        Storyboard = null; // force editor NULL - this prevents them requesting a save upon close
                    // DatabaseChanged is raised only after the lesson and storyboard are already
                    // null, so handlers never see a lesson paired with the new database.
                    _db = value;
                    OnDatabaseChanged(EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    // Failures are reported to the user rather than thrown, so callers cannot tell
                    // whether the assignment took effect.
                    MessageBox.Show(String.Format("Set Database failed.\nError: {0}", ex.Message), "", MessageBoxButton.OK, MessageBoxImage.Information);
                }
            }
        }

        /// <summary>
        /// Event triggered when the global database chanes
        /// </summary>
        public static event EventHandler DatabaseChanged;

        /// <summary>
        /// Determines if a database connection has been established
        /// </summary>
        public static bool HasDatabase => _db != null && _db.DatabaseValid;

        /// <summary>
        /// Whether write access to the current lesson has been lost
        /// </summary>
        private static bool _lessonWriteLockLost = false;

        /// <summary>
        /// Lesson instances whose write access has been revoked; they may not be reopened.
        /// </summary>
        private static readonly ConditionalWeakTable<Impression.Persistence.Lesson, object> _revokedCopies = new ConditionalWeakTable<Impression.Persistence.Lesson, object>();

        /// <summary>
        /// Exact write lock returned by the application Load Lesson operation
        /// </summary>
        private static Impression.DB.DBLock _openedWriteLock = null;

        /// <summary>
        /// Returns the current lesson, which may be null. Setting it re-binds the current storyboard to the new lesson and updates editability.
        /// </summary>
        public static Impression.Persistence.Lesson Lesson
        {
            get
            {
                return _lesson;
            }
            set
            {
                Dispatcher uiDispatcher = Application.Current?.Dispatcher;

                // Off the UI thread, the setter re-enters itself through a blocking Invoke. All
                // lesson state and its events therefore change on the UI thread only.
                if (uiDispatcher != null && !uiDispatcher.CheckAccess())
                {
                    uiDispatcher.Invoke(() => Lesson = value);
                    return;
                }

                try
                {
                    // The two placeholders differ, so clearing an already empty lesson (null to
                    // null) still counts as a replacement.
                    string oldId = _lesson?.LessonID ?? "%%CURRENT__LESSON$$";
                    string newId = value?.LessonID ?? "%%UPDATED_LESSON$$";
                    // Comparison is by LessonID, so a reloaded copy of the same lesson raises
                    // LessonUpdated instead of LessonReplaced.
                    bool replaced = !Object.Equals(oldId, newId);
                    bool sameReference = Object.ReferenceEquals(_lesson, value);

                    _lesson = value;

                    // Once an instance is recorded as revoked, assigning it again always restores
                    // the lost-lock state. A revoked copy cannot regain write access by being set
                    // a second time.
                    if (IsRevokedCopy(value))
                    {
                        _lessonWriteLockLost = true;
                    }

                    // While the lock is marked lost, any lesson assigned here is also recorded as
                    // revoked. This includes a different lesson, until AcceptLoadedLesson clears
                    // the flag.
                    if (_lessonWriteLockLost)
                    {
                        RememberRevokedCopy(value);
                    }

                    if (_lesson != null && _storyboard != null)
                    {
                        // This keeps the current storyboard bound to the matching instance, by
                        // SBID, inside the new lesson object.
                        Impression.Persistence.Storyboard added = _lesson.Storyboards[_storyboard.SBID];
                        if (!Object.ReferenceEquals(_storyboard, added))
                            Storyboard = added;
                    }

                    // Re-assigning the same instance skips the lock query, so editability is left
                    // as it was.
                    if (_lesson != null && _db != null && !sameReference)
                    {
                        bool hasEditLock = _db.Locks.HasSessionLock(_lesson.LessonID, Impression.DB.LessonLockTypes.EditLesson);
                        bool hasReadLock = _db.Locks.HasSessionLock(_lesson.LessonID, Impression.DB.LessonLockTypes.ReadLesson);

                        // An edit lock grants editing only if write access has not been lost. A
                        // read lock, or no lock at all, leaves the lesson read-only.
                        if (hasEditLock && !_lessonWriteLockLost)
                            LessonIsEditable = true;
                        else if (hasReadLock)
                            LessonIsEditable = false;
                        else
                            LessonIsEditable = false;
                    }
                    else if (_lesson == null || _db == null)
                    {
                        LessonIsEditable = false;
                    }

                    // LessonChanged always fires first. It is followed by exactly one of
                    // LessonReplaced or LessonUpdated.
                    OnLessonChanged(EventArgs.Empty);
                    if (replaced)
                        OnLessonReplaced(EventArgs.Empty);
                    else
                        OnLessonUpdated(EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    _lessonIsEditable = false;
                    MessageBox.Show(String.Format("Set Lesson failed.\nError: {0}", ex.Message), "", MessageBoxButton.OK, MessageBoxImage.Information);
                }
            }
        }

        /// <summary>
        /// Event triggered when the global current lesson changes
        /// </summary>
        public static event EventHandler LessonChanged;

        /// <summary>
        /// Event triggered when the global current lesson is updated
        /// </summary>
        public static event EventHandler LessonUpdated;
        
        /// <summary>
        /// Event triggered when the global current lesson is replaced
        /// </summary>
        public static event EventHandler LessonReplaced;

        /// <summary>
        /// Returns the current storyboard, which may be null.
        /// </summary>
        public static Impression.Persistence.Storyboard Storyboard
        {
            get
            {
                return _storyboard;
            }
            set
            {
                Dispatcher uiDispatcher = Application.Current?.Dispatcher;

                if (uiDispatcher != null && !uiDispatcher.CheckAccess())
                {
                    uiDispatcher.Invoke(() => Storyboard = value);
                    return;
                }

                try
                {
                    _storyboard = value;
                    OnStoryboardChanged(EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(String.Format("Set Storyboard failed.\nError: {0}", ex.Message), "", MessageBoxButton.OK, MessageBoxImage.Information);
                }
            }
        }

        /// <summary>
        /// Event triggered when the global current storyboard instance changes
        /// </summary>
        public static event EventHandler StoryboardChanged;

        /// <summary>
        /// Returns the project properties, which should be a non-null, possibly empty collection of properties
        /// </summary>
        public static Impression.Persistence.PersistedPropertiesCollection ProjectProps
        {
            get
            {
                return _projectProps;
            }
            set
            {
                try
                {
                    _projectProps = value;
                    OnProjectPropsChanged(EventArgs.Empty);
                }
                catch (Exception ex)
                {
                    MessageBox.Show(String.Format("Set Project Settings failed.\nError: {0}", ex.Message), "", MessageBoxButton.OK, MessageBoxImage.Information);
                }
            }
        }

        /// <summary>
        /// Event triggered when the global project props is set
        /// </summary>
        public static event EventHandler ProjectPropsChanged;

        /// <summary>
        /// Gets or sets whether a lesson is editable
        /// </summary>
        public static bool LessonIsEditable
        {
            get
            {
                return _lessonIsEditable;
            }
            set
            {
                // The lost-lock flag overrides any attempt to set true. LessonLockChanged fires
                // even when the value does not change.
                _lessonIsEditable = value && !_lessonWriteLockLost;
                OnLessonLockChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Returns whether the original edit lock against the database is still held,
        /// at the instant of invocation.
        /// </summary>
        public static bool CanEditLesson
        {
            get
            {
                // This is not a plain read: when the lock is gone, it permanently invalidates
                // write access to the current lesson.
                return RefreshLessonWriteAccess();
            }
        }

        /// <summary>
        /// Event triggered when the global lesson lock is changed
        /// </summary>
        public static event EventHandler LessonLockChanged;

        /// <summary>
        /// Raises the DatabaseChanged event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnDatabaseChanged(EventArgs e)
        {
            EventHandler handler = DatabaseChanged;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Raises the LessonChanged event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnLessonChanged(EventArgs e)
        {
            EventHandler handler = LessonChanged;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Raises the LessonUpdated event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnLessonUpdated(EventArgs e)
        {
            EventHandler handler = LessonUpdated;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Raises the LessonReplaced event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnLessonReplaced(EventArgs e)
        {
            EventHandler handler = LessonReplaced;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Raises the StoryboardChanged event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnStoryboardChanged(EventArgs e)
        {
            EventHandler handler = StoryboardChanged;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Raises the ProjectPropsChanged event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnProjectPropsChanged(EventArgs e)
        {
            EventHandler handler = ProjectPropsChanged;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Raises the LessonLockChanged event
        /// </summary>
        /// <param name="e">Event Arguments</param>
        protected static void OnLessonLockChanged(EventArgs e)
        {
            EventHandler handler = LessonLockChanged;
            if (handler != null)
                handler(null, e);
        }

        /// <summary>
        /// Registers empty handlers on every event
        /// </summary>
        static StateData()
        {
            // Every event always has at least one subscriber. The null checks in the On methods
            // therefore never skip a raise.
            DatabaseChanged += delegate(object sender, EventArgs e) { };
            LessonChanged += delegate(object sender, EventArgs e) { };
            LessonUpdated += delegate(object sender, EventArgs e) { };
            LessonReplaced += delegate(object sender, EventArgs e) { };
            StoryboardChanged += delegate(object sender, EventArgs e) { };
            ProjectPropsChanged += delegate(object sender, EventArgs e) { };
            LessonLockChanged += delegate(object sender, EventArgs e) { };
        }

        private static void RememberRevokedCopy(Impression.Persistence.Lesson lesson)
        {
            if (lesson != null)
                _revokedCopies.GetValue(lesson, key => new object());
        }

        private static bool IsRevokedCopy(Impression.Persistence.Lesson lesson)
        {
            return lesson != null && _revokedCopies.TryGetValue(lesson, out _);
        }

        /// <summary>
        /// Whether write access to the current lesson has been lost.
        /// </summary>
        public static bool LessonWriteLockLost => _lessonWriteLockLost;

        /// <summary>
        /// Raised after the Load Lesson operation has installed a lesson.
        /// </summary>
        public static event EventHandler LessonLoaded;

        /// <summary>
        /// Installs a lesson after a successful application Load Lesson operation,
        /// recording the write lock held for it at that moment.
        /// </summary>
        internal static void AcceptLoadedLesson(Impression.Persistence.Lesson lesson)
        {
            // A lesson instance that was once revoked can never be reinstalled. Only a freshly
            // loaded object is accepted.
            if (IsRevokedCopy(lesson))
                throw new InvalidOperationException("A revoked lesson copy cannot be reopened. Load a fresh copy from the database.");

            // The lock is captured, and the lost flag cleared, before Lesson is assigned. The
            // setter then computes editability against the new state rather than the previous
            // lesson's loss.
            _openedWriteLock = _db?.Locks.GetSessionLock(lesson.LessonID, Impression.DB.LessonLockTypes.EditLesson);
            _lessonWriteLockLost = false;
            Lesson = lesson;
            LessonLoaded?.Invoke(null, EventArgs.Empty);
        }

        /// <summary>
        /// Permanently treat the current lesson instance as unwritable after a lock probe fails.
        /// </summary>
        public static void InvalidateLessonWriteAccess()
        {
            // Returning early here makes invalidation idempotent, and it ignores the call when no
            // lesson is open.
            if (_lesson == null || _lessonWriteLockLost)
                return;

            _lessonWriteLockLost = true;
            RememberRevokedCopy(_lesson);
            LessonIsEditable = false;
        }

        /// <summary>
        /// Determines whether the exact original edit lock for this lesson is still held.
        /// </summary>
        private static bool HasOriginalWriteLock(Impression.DB.ContentDatabase db, string id, Impression.DB.DBLock original)
        {
            // The lock must belong to this database and lesson. A lock captured for another lesson
            // or connection never counts.
            if (original == null || original.Database != db || original.LessonID != id)
                return false;

            Impression.DB.DBLock current = db.Locks.GetSessionLock(id, Impression.DB.LessonLockTypes.EditLesson);
            // Matching LockDate tells the original lock apart from one re-acquired later. A newer
            // lock with a different date is treated as lost.
            return current != null && current.LockDate == original.LockDate;
        }

        internal static System.Threading.Tasks.Task<bool> ProbeOriginalWriteLockAsync(Impression.DB.ContentDatabase db, string id)
        {
            // The lock is read on the calling thread before the task starts, so a later
            // AcceptLoadedLesson cannot change what this probe compares against.
            Impression.DB.DBLock original = _openedWriteLock;
            return System.Threading.Tasks.Task.Run(() => HasOriginalWriteLock(db, id, original));
        }

        /// <summary>
        /// Gets whether Save may be offered: true when the original write lock is confirmed,
        /// otherwise while the lesson is still editable and its write lock has not been lost.
        /// </summary>
        public static bool CanOfferLessonSave()
        {
            // A failed refresh may invalidate write access as a side effect. The fallback below
            // then sees the lost flag and returns false.
            if (RefreshLessonWriteAccess())
                return true;

            // This branch is reached only when the refresh did not confirm the lock, for example
            // when the database is null.
            return _lessonIsEditable && !_lessonWriteLockLost && _lesson != null;
        }

        /// <summary>
        /// Revalidates the original write lock. If it is no longer held, write access
        /// to the current lesson is invalidated.
        /// </summary>
        public static bool RefreshLessonWriteAccess()
        {
            // No lock query is made unless the lesson is currently editable, open and backed by a
            // database.
            if (_lessonWriteLockLost || !_lessonIsEditable || _lesson == null || _db == null)
                return false;

            try
            {
                if (HasOriginalWriteLock(_db, _lesson.LessonID, _openedWriteLock))
                    return true;

                // A definite negative answer is permanent for this instance, unlike an exception.
                InvalidateLessonWriteAccess();
            }
            catch (Exception)
            {
                // A failed lock check denies access for now.
                return false;
            }

            // Reached only after the lock was found missing and write access has been revoked.
            return false;
        }
    }
}
