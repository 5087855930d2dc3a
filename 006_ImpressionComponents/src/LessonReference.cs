/*
 * Records a lesson by ID, title, identifier and last-access time, paired with a DatabaseReference
 * that says where the lesson lives. An instance is built either from an open Lesson or from JSON
 * that uses the same keys ToJson writes, so references can be saved and reloaded. UpdateLockStatus
 * turns a set of database locks into one status value. GetLesson reopens the lesson through the
 * stored or a given database and returns null on any failure.
 */
using System;
using System.Collections.ObjectModel;

using Impression.DB;
using Impression.Persistence;

using Newtonsoft.Json.Linq;

namespace Impression.Components
{
    public class LessonReference
    {
        public string LessonID { get; protected set; }
        public string Title { get; protected set; }
        public string Identifier { get; protected set; }
        public DateTime LastAccessed { get; protected set; }

        public DatabaseReference DatabaseReference { get; protected internal set; }
        /// <summary>
        /// Stays NotQueried until UpdateLockStatus is called, so callers can tell an unchecked
        /// reference from one that has no locks.
        /// </summary>
        public LessonReferenceLockStatusTypes LockStatus { get; protected internal set; } = LessonReferenceLockStatusTypes.NotQueried;

        #region Construction

        protected internal LessonReference(Lesson lesson, DatabaseReference reference)
        {
            this.LessonID = lesson.LessonID;
            this.Title = lesson.Title;
            this.Identifier = lesson.Identifier;
            // The access time is set to local time when the reference is created; it is not read
            // from the lesson.
            this.LastAccessed = DateTime.Now;

            this.DatabaseReference = reference;
        }

        protected internal LessonReference(JObject json, DatabaseReference reference)
        {
            // Reads the keys that ToJson writes. A missing string key gives null, but casting a
            // missing lastaccessed token to DateTime throws.
            this.LessonID = (string)json["lessonid"];
            this.Title = (string)json["title"];
            this.Identifier = (string)json["identifier"];
            this.LastAccessed = (DateTime)json["lastaccessed"];

            this.DatabaseReference = reference;
        }
        #endregion construction

        #region Presentation
        /// <summary>
        /// dbLocks must not be null, because its Count is read first. An empty collection means the
        /// lesson is free.
        /// </summary>
        protected internal void UpdateLockStatus(ReadOnlyCollection<DBLock> dbLocks)
        {
            // If we have no locks, then we're done here
            if (dbLocks.Count == 0)
            {
                LockStatus = LessonReferenceLockStatusTypes.None;
                return;
            }

            // Since we have locks, we know we're not available

            // How many locks do we have?
            Boolean multipleLocks = (dbLocks.Count > 1);

            // Start with counters
            Int32 unknownLocks = 0;
            Int32 contentServerLocks = 0;
            Int32 LMSLocks = 0;
            Int32 impressionLocks = 0;

            // Now count up the locks by type
            foreach (DBLock lck in dbLocks)
            {
                switch (lck.LockType)
                {
                    case LessonLockTypes.Impression:
                        impressionLocks++;
                        break;
                    case LessonLockTypes.LMS:
                        LMSLocks++;
                        break;
                    case LessonLockTypes.ContentServer:
                        contentServerLocks++;
                        break;
                    default:
                        unknownLocks++;
                        break;
                }
            }

            // Finally (ugh), derive our status value
            if (impressionLocks > 0)
            {
                // Types are checked in priority order: Impression, then LMS, then content server,
                // then unknown. multipleLocks counts every lock of any type. For example, one
                // Impression lock plus one LMS lock gives MultipleImpression, not a mixed status.
                LockStatus = multipleLocks ? LessonReferenceLockStatusTypes.MultipleImpression :
                                              LessonReferenceLockStatusTypes.Impression;
                return;
            }

            if (LMSLocks > 0)
            {
                LockStatus = multipleLocks ? LessonReferenceLockStatusTypes.MultipleLMS :
                                             LessonReferenceLockStatusTypes.LMS;
                return;
            }

            if (contentServerLocks > 0)
            {
                LockStatus = multipleLocks ? LessonReferenceLockStatusTypes.MultipleContentServer :
                                             LessonReferenceLockStatusTypes.ContentServer;
                return;
            }

            // This is reached only when every lock fell into the default case. For example, two
            // locks of types not listed above give MultipleUnknown.
            LockStatus = multipleLocks ? LessonReferenceLockStatusTypes.MultipleUnknown :
                                         LessonReferenceLockStatusTypes.Unknown;
        }
        #endregion Presentation

        #region Usage

        protected internal JObject ToJson()
        {
            return new JObject() {
                {"lessonid", LessonID},
                {"title", Title},
                {"identifier", Identifier },
                {"lastaccessed", LastAccessed}
            };
        }

        /// <summary>
        /// Lesson IDs must match exactly. Whether the databases match is decided by the concrete
        /// DatabaseReference type, such as a filename comparison for MDB references.
        /// </summary>
        protected internal Boolean IsReferenceOf(Lesson lesson, DatabaseReference reference)
        {
            return (  (lesson != null)                 && 
                      (lesson.LessonID == LessonID)    &&
                      this.DatabaseReference.IsReferenceOf(reference)  );
        }
        protected internal bool IsReferenceOf(LessonReference lessonReference, DatabaseReference databaseReference)
        {
            return (  (lessonReference != null)         &&
                      (lessonReference.LessonID == LessonID)     &&
                      this.DatabaseReference.IsReferenceOf(databaseReference)  );
        }

        /// <summary>
        /// This variation of GetLesson opens the lesson in its database
        /// so we can update the lesson reference associated with this
        /// LessonReference instance
        /// </summary>
        public Lesson GetLesson()
        {
            try {
                // Any exception from opening the database or loading the lesson is swallowed and
                // returned as null, so callers must check for null.
                return GetLesson(this.DatabaseReference.GetDatabase());
            } catch {
                return null;
            }
        }

        /// <summary>
        /// This variation of GetLesson is intended to be used when
        /// referencing lessons directly through their parent database,
        /// like task list processing
        /// </summary>
        public Lesson GetLesson(ContentDatabase database)
        {
            try
            {
                // A missing lesson or a database error gives null here instead of an exception.
                return database.Lessons.GetLesson(LessonID);
            }
            catch {
                return null;
            }
        }
        #endregion Usage
    }
}
