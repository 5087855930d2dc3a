//----------------------------------------------------------------------------------------------------
using System;
using System.Windows;
using System.Data.SqlClient;
using System.Collections.Generic;
using Impression.DB;
using Impression.Components;
using Impression;
using Impression.Persistence;

//----------------------------------------------------------------------------------------------------
namespace ImpressionScribe
{
    //------------------------------------------------------------------------------------------------
    internal class DatabaseInitializer
    {
        /// <summary>
        /// Shared active database, replaced by LoadDatabase only after validation succeeds and by
        /// OpenMDB after its own validation.
        /// </summary>
        public static ContentDatabase contentDatabase = null;
        /// <summary>
        /// When null, both this class and LessonInitializer skip recording recently used entries.
        /// </summary>
        public static ReferenceManager referenceManager = null;
        public static string databasePath = null;
        /// <summary>
        /// Maximum number of entries kept in the recently used database list.
        /// </summary>
        private static readonly int REFERENCE_LIMIT = 10;

        /// <summary>
        /// Reset at the start of each LoadDatabase call and filled from caught exceptions or
        /// validation stage errors, so callers can show why a load failed.
        /// </summary>
        public static string StatusMessage { get; private set; } = string.Empty;

		internal static int ReferenceLimit => REFERENCE_LIMIT;

		/// <summary>Properties loaded with the last activated database.</summary>
		internal static PersistedPropertiesCollection LoadedProjectProperties { get; private set; }

		/// <summary>
		/// Specifies what to do in the scenario that the file has
		/// already been loaded but with a new database
		/// </summary>
		/// <param name="db">Database to validate and load.</param>
		public static DatabaseLoadResults LoadDatabase(ContentDatabase db,
            ContentDatabase previousDatabaseToAbandon = null, Lesson previousLessonToAbandon = null)
        {
            // Cleared first so an Invalid, Unknown or Failed result carries no message or
            // properties left over from an earlier call.
            StatusMessage = string.Empty;
            LoadedProjectProperties = null;
            try
            {
                var type = db.DatabaseType;
                // Handlers are attached before Validate so each stage is reported to the loading
                // screen; Db_ValidationComplete detaches all three again.
                db.ValidationStageBegin += Db_ValidationStageBegin;
                db.ValidationStageComplete += Db_ValidationStageComplete;
                db.ValidationComplete += Db_ValidationComplete;
                switch (type)
                {
                    case DatabaseTypes.Mdb:
                        if (!db.Validate(true))
                            return DatabaseLoadResults.Invalid;
                        var scribeSettings = db.Course.GetProjectProperties();
                        // ReleasePreviousLessonLock can throw, and the catch below then returns
                        // Failed before contentDatabase and the loaded properties are replaced.
                        SaveReferences(db);
                        ReleasePreviousLessonLock(previousDatabaseToAbandon, previousLessonToAbandon);
                        contentDatabase = db;
                        LoadedProjectProperties = scribeSettings;
                        ProjectProperties.SetCollectionSilently(scribeSettings);
                        // A lesson from the previously active database does not belong to the new
                        // one, so it is cleared.
                        if (StateData.Lesson != null)
                            StateData.Lesson = null;
                        return DatabaseLoadResults.Success;

                    case DatabaseTypes.SqlServer:
                        if (!db.Validate(true))
                            return DatabaseLoadResults.Invalid;
                        // SQL Server projects are also rejected when the user has no rights, with
                        // a status message the caller can display.
                        if (db.AccessRights == DatabaseAccessRights.None)
                        {
                            StatusMessage = "User does not have access to this project.";
                            return DatabaseLoadResults.Failed;
                        }
                        var settings = db.Course.GetProjectProperties();
                        SaveReferences(db);
                        ReleasePreviousLessonLock(previousDatabaseToAbandon, previousLessonToAbandon);
                        contentDatabase = db;
                        LoadedProjectProperties = settings;
                        ProjectProperties.SetCollectionSilently(settings);
                        StateData.Lesson = null;
                        return DatabaseLoadResults.Success;

                    case DatabaseTypes.Invalid:
                        return DatabaseLoadResults.Invalid;

                    case DatabaseTypes.Unknown:
                    default:
                        return DatabaseLoadResults.Unknown;
                }
            }
            catch (Exception error)
            {
                // notifyUser is false, so no message box is shown here; the caller is expected to
                // present StatusMessage.
                StatusMessage = error.GetBaseException().Message;
                DatabaseFailure.Report("load the project", error, false);
                return DatabaseLoadResults.Failed;
            }
        }

        static void ReleasePreviousLessonLock(ContentDatabase abandonedDatabase, Lesson abandonedLesson)
        {
            // With nothing abandoned this is a normal switch, so the current lesson's session lock
            // is removed. When ProjectSwitchPreparation abandoned an unreachable database, no lock
            // is touched, but the call throws if the current database or lesson is no longer the
            // one abandoned. That prevents the new project from opening over state that changed in
            // the meantime.
            if (abandonedDatabase == null && abandonedLesson == null) {
                if (StateData.Lesson != null) StateData.Database.Locks.RemoveSessionLock(StateData.Lesson.LessonID);
            } else if (!ReferenceEquals(abandonedDatabase, StateData.Database) || !ReferenceEquals(abandonedLesson, StateData.Lesson)) {
                throw new InvalidOperationException("The current project or lesson changed while switching projects. The other project was not opened.");
            }
        }

        //------------------------------------------------------------------------------------------------
        /// <summary>
        /// Sets the loading message using a string value.
        /// </summary>
        public static void SetStatusMessage(string message)
        {
            // Null or empty input leaves the existing message unchanged.
            if (!string.IsNullOrEmpty(message))
                StatusMessage = message;
        }

        //------------------------------------------------------------------------------------------------
        /// <summary>
        /// Opens a database based on it's type.
        /// </summary>
        public static ValidationResults OpenDatabase(DatabaseTypes databaseType)
        {
            // Only Mdb has a case; any other type, including SqlServer, reaches the default branch
            // and returns Unknown.
            switch (databaseType)
            {
                case DatabaseTypes.Mdb:
                    return OpenMDB();

                case DatabaseTypes.Invalid:
                    return ValidationResults.Invalid;

                case DatabaseTypes.Unknown:
                default:
                    return ValidationResults.Unknown;
            }
        }
        /// <summary>
        /// Opens a database based on a specified path.
        /// </summary>
        private static ValidationResults OpenMDB()
        {
            try
            {
                System.Windows.Forms.OpenFileDialog o = new System.Windows.Forms.OpenFileDialog();
                o.Filter = "database files (*.mdb)|*.mdb";
                if (o.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    // The path is stored before validation, so it holds the chosen file even when
                    // validation then fails.
                    databasePath = o.FileName;
                    MDBContentDatabase db = new MDBContentDatabase(databasePath);

                    if (!db.Validate(true))
                        return ValidationResults.Invalid;

                    // Unlike LoadDatabase, this only sets contentDatabase; it records no
                    // references, releases no lock and loads no project properties.
                    contentDatabase = db;
                    return ValidationResults.Valid;
                }
                else
                {
                    return ValidationResults.Canceled;
                }
            }
            catch (Exception error)
            {
                StatusMessage = error.GetBaseException().Message;
                // Unlike LoadDatabase, the user is shown the error here.
                DatabaseFailure.Report("open the project database", error);
                return ValidationResults.Invalid;
            }
        }

        //------------------------------------------------------------------------------------------------
        private static ValidationResults OpenSQL()
        {
            return ValidationResults.Valid;
        }
        /// <summary>Records the database in the recently used list.</summary>
        private static void SaveReferences(ContentDatabase db)
        {
            // The database is added first and the list trimmed afterwards, so it can briefly hold
            // one extra entry.
            if (referenceManager != null)
            {
                referenceManager.Add(db);

                List<DatabaseReference> references = referenceManager.GetDatabaseReferences();
                // Entries at positions REFERENCE_LIMIT and beyond in the returned list are
                // removed; with 12 references, those at indexes 10 and 11 go.
                for (int i = REFERENCE_LIMIT; i < references.Count; ++i)
                    referenceManager.Remove(references[i]);

                // The trimmed list is stored as JSON in user settings and saved immediately.
                Properties.Settings.Default.MostRecentlyUsedData = referenceManager.ToJsonString();
                Properties.Settings.Default.Save();
            }
        }
        //------------------------------------------------------------------------------------------------
        private static void Db_ValidationComplete(object sender, ValidationCompleteEventArgs e)
        {
            // Runs once validation ends and detaches the handlers. Without this, each LoadDatabase
            // call on the same database would add another subscription and repeat every message.
            LoadingInfo.Tasks.Add(e.Success ? "Database checks passed; loading project settings..." : e.Cancelled ? "Database checks cancelled." : "Database checks failed.");
            ((ContentDatabase)sender).ValidationStageBegin -= Db_ValidationStageBegin;
            ((ContentDatabase)sender).ValidationStageComplete -= Db_ValidationStageComplete;
            ((ContentDatabase)sender).ValidationComplete -= Db_ValidationComplete;
        }
        /// <summary>
        /// An event for when a stage of the Validate method has been completed.
        /// </summary>
        /// See also: ValidationStageComplete
        private static void Db_ValidationStageComplete(object sender, ValidationStageCompleteEventArgs e)
        {
            // A missing exception counts as an empty message, so only stages that failed with real
            // text update the status and task list.
            if (!string.IsNullOrWhiteSpace(e.Exception?.Message ?? ""))
            {
                StatusMessage = e.Exception.Message;
                LoadingInfo.Tasks.Add(e.Exception.Message);
                System.Console.WriteLine("StageComplete Exception: " + e.Exception.Message);
            }
        }
        /// <summary>
        /// An event for when a stage of the Validate method has begun.
        /// </summary>
        /// See also: ValidationStageBegin
        private static void Db_ValidationStageBegin(object sender, ValidationStageBeginEventArgs e)
        {
            // Each stage description is appended to the loading screen's task list as it starts.
            LoadingInfo.Tasks.Add(e.Description);
        }
    }
}
