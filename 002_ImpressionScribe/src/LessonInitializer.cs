/*
 * Opens a lesson after checking that it exists, the user's rights and any existing locks. It asks
 * the user when read-only is the only option, and may show the lock manager to clear another
 * user's write lock before retrying. On success it releases the previous lesson's session lock and
 * makes the given database current. It then adds a session lock of the final type, hands the
 * lesson to StateData, resets undo history and records it as recently used. CloseLesson undoes the
 * read and edit session locks.
 */
using System;
using System.Windows;
using Impression.DB;
using Impression.Components;
using System.Collections.Generic;
using Impression;
using Impression.Persistence;
using System.Collections.ObjectModel;
using ImpressionScribe.Properties;
using System.Threading;
using MessageBox = Xceed.Wpf.Toolkit.MessageBox;

namespace ImpressionScribe
{
    internal class LessonInitializer
    {
        /// <summary>
        /// Separate limit for the recently used lesson list, with the same value as the database
        /// list.
        /// </summary>
        private static readonly int REFERENCE_LIMIT = 10;

        public static LessonLoadResults LoadLesson(Lesson lesson, LessonLockTypes lockType = LessonLockTypes.EditLesson)
        {
            // Without a loaded database there is nothing to open from, so the load fails without
            // prompting.
            if (StateData.Database == null)
                return LessonLoadResults.Failed;
            return LoadLesson(lesson, StateData.Database, lockType);
        }
        public static LessonLoadResults LoadLesson(Lesson lesson, ContentDatabase db, LessonLockTypes lockType = LessonLockTypes.EditLesson)
        {
            try
            {
                // 1. Verify it's there
                if (!db.Lessons.Exists(lesson))
                {
                    MessageBox.Show(Application.Current.MainWindow, String.Format("Lesson not found in in the current database. \n\nLesson title: {0} \n\nProject title: {1}", lesson.Title, db.Title));
                    return LessonLoadResults.Failed;
                }

                // 2. check access
                DatabaseAccessRights accessRights = db.AccessRights;
                
                // Quickly check access rights first
                if (accessRights == DatabaseAccessRights.None)
                {
                    MessageBox.Show(Application.Current.MainWindow, "You do not have access to this lesson.");
                    // A user without rights gets Canceled rather than Failed.
                    return LessonLoadResults.Canceled;
                }
                else if (accessRights == DatabaseAccessRights.ReadOnly)
                {
                    if (MessageBox.Show(Application.Current.MainWindow, "You do not have write permissions for this lesson.  Would you like to open it read-only?", "Confirm read-only access", MessageBoxButton.OKCancel) == MessageBoxResult.Cancel)
                        return LessonLoadResults.Canceled;
                    // Read-only rights override the requested lock type, so the edit-lock handling
                    // below is skipped.
                    lockType = LessonLockTypes.ReadLesson; // Force read-only
                }

                // Check to determine if it is closed/locked...
                if (db.Locks.HasLock(lesson.LessonID, LessonLockTypes.Closed))
                {
                    // A Closed lock blocks opening in any mode.
                    MessageBox.Show(Application.Current.MainWindow,
                    "This lesson is closed and cannot be edited.", "Open Lesson Error",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                    return LessonLoadResults.Failed;
                }
                else if (db.Locks.HasLock(lesson.LessonID, LessonLockTypes.Administrator))
                {
                    if (MessageBox.Show(Application.Current.MainWindow,
                    "This lesson has been locked by an Administrator.  Would you like to open the lesson in read-only mode?.", "Open Lesson Error",
                    MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes)
                        lockType = LessonLockTypes.ReadLesson;
                    else
                        return LessonLoadResults.Canceled;
                }

                if (db.Locks.HasLock(lesson.LessonID, LessonLockTypes.Administrator) && lockType != LessonLockTypes.ReadLesson)
                {
                    if (MessageBox.Show(Application.Current.MainWindow,
                    "This lesson is locked.  Would you like to open the lesson in read-only mode?.", "Open Lesson Error",
                    MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes)
                        lockType = LessonLockTypes.ReadLesson;
                    else
                        return LessonLoadResults.Canceled;
                }

                // True when reading, or when an edit lock exists that this session does not hold.
                // For example, if another user holds the edit lock, HasSessionLock is false and
                // HasLock is true, so the result is true.
                bool writeLocked = lockType == LessonLockTypes.ReadLesson || (!db.Locks.HasSessionLock(lesson.LessonID, LessonLockTypes.EditLesson) && db.Locks.HasLock(lesson.LessonID, LessonLockTypes.EditLesson));
                if (lockType == LessonLockTypes.EditLesson)
                {
                    if (writeLocked)
                    {
                        (Application.Current as App).CloseSplash();
                        // IsSessionLock first deletes stale write locks left by this session; only
                        // locks held by others lead to the prompts below.
                        if (!IsSessionLock(lesson.LessonID, db))
                        {
                            // On SQL Server, only Administrator and Superuser users may clear
                            // another user's lock; everyone else is turned away.
                            if (db is SQLContentDatabase sqlDb && sqlDb.AccessRights != DatabaseAccessRights.Administrator && sqlDb.AccessRights != DatabaseAccessRights.Superuser)
                            {
                                // just tell them the lesson is locked write and cancel opening it
                                MessageBox.Show(Application.Current.MainWindow, "The lesson you are attempting to open is locked by another user.");
                                return LessonLoadResults.Canceled;
                            }
                            LoadingInfo.Tasks.Add("Displaying Lock Manager.");
                            Dialogs.LockManagerDialog lm = new Dialogs.LockManagerDialog(db, lesson, "The lesson you are attempting to open is locked by another user.  You can unlock the lesson by selecting the write-lock and selecting delete.");
                            lm.ShowDialog();
                            // Closing the dialog without a true result cancels the load.
                            if (!lm.DialogResult.HasValue || !lm.DialogResult.Value)
                                return LessonLoadResults.Canceled;
                            else
                            {
                                // Check to see if they resolved the potential stale lock issue...
                                writeLocked = db.Locks.HasLock(lesson.LessonID, LessonLockTypes.EditLesson);
                                // The retry runs every check again and can show the lock manager
                                // once more if the lock is still held.
                                if (writeLocked)
                                    return LoadLesson(lesson, db, lockType); // Call recursively to try again...
                            }
                        }
                    }
                }

                // Close any other if applicable...
                if (StateData.Lesson != null)
                    StateData.Database.Locks.RemoveSessionLock(StateData.Lesson.LessonID);

                if (!db.Equals(StateData.Database))
                    StateData.Database = db;

                StateData.Database.Locks.AddSessionLock(lesson.LessonID, lockType, true);
                ProjectProperties.ResolveCategories(lesson);
                // Complete every lesson dependency before editors observe StateData.Lesson.
                StateData.AcceptLoadedLesson(lesson);
                // Reset after the new lesson is in place, so undo steps from the previous lesson
                // cannot be applied to it.
                UndoRedo.UndoRedoProcessor.UndoRedoStack.Reset();
                SaveReferences(lesson, db);
                return LessonLoadResults.Success;
            }
            catch (Exception e)
            {
                // Any failure, including from lock or dialog calls, is shown to the user and
                // reported as Failed.
                DatabaseFailure.Report("open the lesson", e);
                return LessonLoadResults.Failed;
            }
        }

        /// <summary>
        /// Only read and edit session locks are removed; other lock types stay. If removal throws,
        /// the error is rethrown with context and the lesson stays set.
        /// </summary>
        public static void CloseLesson()
        {
            // Close the lesson and remove locks associated with the current computer.
            if (StateData.Database != null && StateData.Lesson != null)
            {
                try
                {
                    string id = StateData.Lesson.LessonID;
                    foreach (DBLock dbLock in StateData.Database.Locks.GetSessionLocks(StateData.Lesson.LessonID))
                    {
                        if (dbLock.LockType == LessonLockTypes.ReadLesson || dbLock.LockType == LessonLockTypes.EditLesson)
                            StateData.Database.Locks.RemoveSessionLock(StateData.Lesson.LessonID, dbLock.LockType);
                    }

                    StateData.Lesson = null;
                }
                catch (Exception e)
                {
                    throw new Exception("Could not close lesson:\n\n" + e.Message, e);
                }
            }
        }
        /// <summary>
        /// Returns true when every lock on the lesson was a write lock from this session, removing
        /// each such lock as it goes. A lesson with no locks also gives true. Any exception gives
        /// false, so an unreadable lock state is treated as held by someone else.
        /// </summary>
        protected static bool IsSessionLock(string lessonID, ContentDatabase db = null)
        {
            try
            {
                if (db == null && StateData.Database == null)
                    return false;
                db = db ?? StateData.Database;

                ReadOnlyCollection<DBLock> locks = db.Locks.GetLocks(lessonID);
                bool allSessionLocked = true;
                foreach (DBLock dbLock in locks)
                {
                    if ((dbLock.IsWriteLock) && dbLock.SessionID == SystemInformation.SessionID)
                        db.Locks.RemoveLock(dbLock); // If it's a stale write lock on the same session - just remove it...
                    else
                        allSessionLocked = false;
                }
                return allSessionLocked;
            }
            catch
            {
                return false;
            }
        }
        private static void SaveReferences(Lesson lesson, ContentDatabase db)
        {
            // The same add-then-trim scheme as DatabaseInitializer.SaveReferences, applied to the
            // lesson list and stored in the same setting.
            if (DatabaseInitializer.referenceManager != null)
            {
                DatabaseInitializer.referenceManager.Add(lesson, db);

                List<LessonReference> references = DatabaseInitializer.referenceManager.GetLessonReferences(false);
                for (int i = REFERENCE_LIMIT; i < references.Count; ++i)
                {
					DatabaseInitializer.referenceManager.Remove(references[i]);
                }

                Settings.Default.MostRecentlyUsedData = DatabaseInitializer.referenceManager.ToJsonString();
                Settings.Default.Save();
            }
        }
    }
}
