/*
 * Keeps a list of referenced content databases, each holding references to lessons opened from it,
 * and persists that list as a JSON object with a "databases" array. Load rebuilds the list from
 * that JSON and ToJsonString writes it back. Add replaces any matching database reference while
 * keeping its lessons. Queries flatten lesson references across databases, sort them newest access
 * first, and can check each one's lock status against the live database. The user and machine
 * names given at construction are passed to every SQL reference so it can open its database later.
 */
using Impression.DB;
using Impression.Persistence;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace Impression.Components
{
    public class ReferenceManager
    {
        protected List<DatabaseReference> databaseReferences = new List<DatabaseReference>();

        /// <summary>
        /// Connector data sources that failed during the current lock-data pass of
        /// GetLessonReferences; that method clears this list when it starts.
        /// </summary>
        protected List<string> MissingConnectorDatabases = new List<string>();

        public ReferenceManager(string currentUser, string currentMachine)
        {
            CurrentUser = currentUser;
            CurrentMachine = currentMachine;
        }

        public ReferenceManager(string data, string currentUser, string currentMachine)
        {
            CurrentUser = currentUser;
            CurrentMachine = currentMachine;
            Load(data);
        }

        protected string CurrentUser { get; set; }
        protected string CurrentMachine { get; set; }

        /// <summary>
        /// Replaces rather than merges: the list is cleared first, so blank data leaves the manager
        /// empty. A "databases" array must be present and each entry needs a numeric
        /// "databasetype"; entries that are neither MDB nor SQL are skipped.
        /// </summary>
        public void Load(string data)
        {
            Clear();

            if (string.IsNullOrWhiteSpace(data))
                return;


            var parsed = JObject.Parse(data);

            JArray dbArray = (JArray)parsed["databases"];

            foreach(JObject dbEntry in dbArray)
            {
                switch((DatabaseTypes)(int)dbEntry["databasetype"])
                {
                    case DatabaseTypes.MDB:
                        databaseReferences.Add(new MDBDatabaseReference(dbEntry));
                        break;
                    case DatabaseTypes.SQL:
                        databaseReferences.Add(new SQLContentDatabaseReference(dbEntry,CurrentUser, CurrentMachine));
                        break;
                }
            }
        }

        public string ToJsonString()
        {
            JObject results = new JObject();
            JArray dbArray = new JArray();

            foreach(DatabaseReference dbRef in databaseReferences)
            {
                dbArray.Add(dbRef.ToJson());
            }

            results["databases"] = dbArray;

            return results.ToString();
        }

        public bool IsEmpty { get { return databaseReferences.Count == 0; } }

        /// <summary>
        /// Sorting by LastAccessed descending puts the newest first. An empty list yields null;
        /// otherwise the chosen reference's GetDatabase result, which may itself be null, is
        /// returned.
        /// </summary>
        public ContentDatabase GetMostRecentlyUsedDatabase()
        {
            DatabaseReference recentReference = (from reference in databaseReferences orderby reference.LastAccessed descending select reference).FirstOrDefault();

            return recentReference?.GetDatabase();
        }

        /// <summary>
        /// The database-filtered list is already newest first, so element 0 is the most recently
        /// accessed lesson for that database; null when it has none.
        /// </summary>
        public Lesson GetMostRecentlyUsedLesson(ContentDatabase database)
        {
            List<LessonReference> lsnReferences = GetLessonReferences(database, false);

            if (lsnReferences.Count == 0)
                return null;

            return lsnReferences[0].GetLesson();
        }

        public List<DatabaseReference> GetDatabaseReferences()
        {
            // Returns a new list, so callers can reorder or change it without touching the
            // manager's own list.
            return new List<DatabaseReference>(from reference in databaseReferences orderby reference.LastAccessed descending select reference);
        }

        /// <summary>
        /// Flattens every database's lesson references into one list ordered newest access first;
        /// when lock data is requested, each reference's lock status is set in place.
        /// </summary>
        public List<LessonReference> GetLessonReferences(bool IncludeLockData = false)
        {
            List<LessonReference> lessonReferences = new List<LessonReference>(from reference in (from x in databaseReferences select x.GetLessonReferences()).SelectMany(x => x) orderby reference.LastAccessed descending select reference);
            MissingConnectorDatabases.Clear();

            if (IncludeLockData)
            {
                foreach (LessonReference reference in lessonReferences)
                    try
                    {
                        SQLContentDatabaseReference sqlRef = reference.DatabaseReference as SQLContentDatabaseReference;

                        if (sqlRef != null)
                        {
                            // A data source that already failed in this pass is marked Error at
                            // once, so an unreachable server is contacted once rather than once
                            // per lesson.
                            if (MissingConnectorDatabases.Contains(sqlRef.ConnectorDataSource))
                            {
                                reference.LockStatus = LessonReferenceLockStatusTypes.Error;
                                continue;
                            }
                            else
                            {
                                SQLConnectorDatabase sqlDatabase = new SQLConnectorDatabase(sqlRef.ConnectorDataSource, sqlRef.ConnectorCatalog, sqlRef.ConnectorUsername, sqlRef.ConnectorPassword, sqlRef.EncryptConnection, sqlRef.TrustServerCertificate);

                                // The connector is checked before GetDatabase, and a failure
                                // records the data source for the rest of this pass.
                                if (!sqlDatabase.Validate(true))
                                {
                                    MissingConnectorDatabases.Add(sqlRef.ConnectorDataSource);
                                    reference.LockStatus = LessonReferenceLockStatusTypes.Error;
                                    continue;
                                }
                            }
                        }


                        ContentDatabase database = reference.DatabaseReference.GetDatabase();

                        if (database != null)
                            reference.UpdateLockStatus(database.Locks.GetLocks(reference.LessonID));
                        else
                            reference.LockStatus = LessonReferenceLockStatusTypes.Error;

                    }
                    catch (Exception ex)
                    {
                        // A failure marks only this reference as Error. For SQL references the
                        // data source is also recorded, without duplicates, so later lessons on it
                        // skip the connection attempt.
                        Console.WriteLine(ex.ToString());
                        reference.LockStatus = LessonReferenceLockStatusTypes.Error;

                        if (reference.DatabaseReference.DatabaseType == DatabaseTypes.SQL)
                        {
                            SQLContentDatabaseReference sqlRef = reference.DatabaseReference as SQLContentDatabaseReference;
                            if (sqlRef != null)
                                if (!MissingConnectorDatabases.Contains(sqlRef.ConnectorDataSource))
                                    MissingConnectorDatabases.Add(sqlRef.ConnectorDataSource);
                        }
                    }
            }

            return lessonReferences;
        }

        /// <summary>
        /// Keeps only lesson references whose database reference matches the given database. Lock
        /// data is read from that database directly, and a failing lookup marks just that reference
        /// as Error.
        /// </summary>
        public List<LessonReference> GetLessonReferences(ContentDatabase database, bool IncludeLockData = false)
        {
            if (database == null)
                return new List<LessonReference>();

            List<LessonReference> lessonReferences = new List<LessonReference>(from reference in (from x in databaseReferences select x.GetLessonReferences()).SelectMany(x => x) where reference.DatabaseReference.IsReferenceOf(database) orderby reference.LastAccessed descending select reference);

            if (IncludeLockData)
                foreach (LessonReference reference in lessonReferences)
                    try
                    {
                        reference.UpdateLockStatus(database.Locks.GetLocks(reference.LessonID));
                    }
                    catch (Exception)
                    {
                        reference.LockStatus = LessonReferenceLockStatusTypes.Error;
                    }

            return lessonReferences;
        }

        public List<LessonReference> GetLessonReferences(DatabaseReference databaseReference, bool IncludeLockData = false)
        {
            if (databaseReference == null)
                return new List<LessonReference>();

            // With lock data, the reference is resolved to a live database and filtered by it; if
            // GetDatabase returns null, the result is an empty list.
            if (IncludeLockData)
                return GetLessonReferences(databaseReference.GetDatabase(), true);

            // Without lock data no connection is made, and matching is done reference to
            // reference.
            return new List<LessonReference>(from reference in (from x in databaseReferences select x.GetLessonReferences()).SelectMany(x => x) where reference.DatabaseReference.IsReferenceOf(databaseReference) orderby reference.LastAccessed descending select reference);
        }

        public void Add(ContentDatabase database)
        {
            if (database == null)
                return;

            // Lessons are collected before Remove discards the old matching references, then moved
            // onto the new reference. Re-adding a database therefore refreshes its stored details
            // but keeps its lessons, and the new reference goes to the end of the list.
            List<LessonReference> relatedLessonReferences = GetLessonReferences(database);
            Remove(database);

            DatabaseReference newReference = NewDatabaseReference(database);
            newReference.ReplaceLessonReferences(relatedLessonReferences);

            databaseReferences.Add(newReference);
        }

        public void Add(Lesson lesson, ContentDatabase database)
        {
            if (lesson == null || database == null)
                return;

            // Add(database) first replaces any matching references with a new one, and the loop
            // then adds the lesson to it.
            Add(database);

            foreach (DatabaseReference reference in databaseReferences)
                if (reference.IsReferenceOf(database))
                    reference.Add(lesson);
        }

        public void Remove(ContentDatabase database)
        {
            // Removes every reference that matches the database, not just the first.
            IEnumerable<DatabaseReference> query = from reference in databaseReferences where reference.IsReferenceOf(database) select reference;

            databaseReferences.RemoveAll(x => query.Contains(x));
        }

        public void Remove(DatabaseReference databaseReference)
        {
            IEnumerable<DatabaseReference> query = from reference in databaseReferences where reference.IsReferenceOf(databaseReference) select reference;

            databaseReferences.RemoveAll(x => query.Contains(x));
        }
        public void Remove(Lesson lesson, ContentDatabase database)
        {
            // A null or unmatched database gives an empty list, so nothing is removed. Otherwise
            // Remove(lesson) is called on the owning reference once for each lesson reference
            // found.
            List<LessonReference> relatedLessonReferences = GetLessonReferences(database);

            foreach (LessonReference lessonReference in relatedLessonReferences)
                lessonReference.DatabaseReference.Remove(lesson);
        }

        public void Remove(LessonReference lessonReference)
        {
            // Same pattern, keyed on the lesson reference's own database reference.
            List<LessonReference> relatedLessonReferences = GetLessonReferences(lessonReference.DatabaseReference);

            foreach (LessonReference relatedLessonReference in relatedLessonReferences)
                relatedLessonReference.DatabaseReference.Remove(lessonReference);
        }

        public void Clear()
        {
            // Assigns a new list rather than clearing the old one; MissingConnectorDatabases is
            // left as it is.
            databaseReferences = new List<DatabaseReference>();
        }

        /// <summary>
        /// Picks the reference type from the database's runtime type; any other type gives null.
        /// </summary>
        protected DatabaseReference NewDatabaseReference(ContentDatabase database)
        {
            if (database is MDBContentDatabase)
                return new MDBDatabaseReference((MDBContentDatabase)database);
            
            if(database is SQLContentDatabase)
                return new SQLContentDatabaseReference((SQLContentDatabase)database, CurrentUser, CurrentMachine);

            return null;
        }

        
    }
}
