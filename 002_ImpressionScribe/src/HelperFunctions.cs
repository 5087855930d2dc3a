/*
 * Saves a lesson to the database through a fixed series of gates: the database is present and
 * valid, the lesson exists, the lesson is the editable active copy, no blocking lock is held, and
 * write ownership is re-confirmed. Only then does it stamp properties, serialize, write, and read
 * the data back for comparison. Most failed gates show a message box and return false. The
 * remaining helpers export the project's properties as a JSON configuration file and resolve
 * tokenized paths through the database's detokenizer.
 */
using Impression.DB;
using Impression.Persistence;
using System.Windows.Controls;
using System.Windows;
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using ImpressionScribe.Dialogs;

namespace ImpressionScribe
{
    class HelperFunctions
    {
        /// <summary>
        /// Returns true only when the lesson was written and the stored XML reads back identical.
        /// It returns false silently when there is no database or it is invalid, or when ownership
        /// is lost just before the write.
        /// </summary>
        public static bool SaveLesson(Lesson lesson)
        {
            var Database = StateData.Database;
            if (Database == null)
                return false;

            if (lesson == null)
            {
                MessageBox.Show(Application.Current?.MainWindow, "No lesson");
                return false;
            }

            if (!Database.DatabaseValid)
                return false;

            int snLength;
            try
            {
                // The existence check sits inside a try block because a server or network failure
                // throws rather than returning false.
                if (!Database.Lessons.Exists(lesson.LessonID))
                {
                    MessageBox.Show(Application.Current?.MainWindow, $"Scribe could not confirm that this lesson is available in the database. Nothing was saved.\n\n" +
                        $"The database server or network may be unavailable. Contact IT. Keep Scribe open and use File > Dump Lesson XML to preserve a separate copy of your work.\n\nlessonID: {lesson.LessonID}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return false;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(Application.Current?.MainWindow, $"Scribe could not check the lesson in the database. Contact IT to check the database server and network. Keep Scribe open and use File > Dump Lesson XML to preserve your work.\n\n{ex.Message}", "Database Connection", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            // The reference comparison ensures the lesson being saved is the same object as the
            // active copy, so a stale copy cannot be written over it.
            if (!StateData.LessonIsEditable || StateData.Lesson == null || StateData.Lesson != lesson)
            {
                MessageBox.Show(Application.Current?.MainWindow, "This lesson is read-only, its write lock was removed, or this is no longer the active copy. Nothing was saved. Use Dump Lesson XML to preserve your work before reopening.", "Save Lesson", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                return false;
            }

            try
            {
                // Any one condition blocks the save: no read-write rights, a session read lock, an
                // administrator lock, or a closed lock.
                if (!Database.HasAccessRights(DatabaseAccessRights.ReadWrite) ||
                    Database.Locks.HasSessionLock(lesson.LessonID, LessonLockTypes.ReadLesson) ||
                    Database.Locks.HasLock(lesson.LessonID, LessonLockTypes.Administrator) ||
                    Database.Locks.HasLock(lesson.LessonID, LessonLockTypes.Closed))
                {
                    MessageBox.Show(Application.Current?.MainWindow, "This lesson cannot currently be edited. Your changes will not be saved.", "Save Lesson", MessageBoxButton.OK, MessageBoxImage.Asterisk);
                    return false;
                }

                // Write ownership is re-confirmed before pending change logs are flushed, so logs
                // are only flushed for a lesson this session still owns.
                if (!StateData.RefreshLessonWriteAccess())
                {
                    MessageBox.Show(Application.Current?.MainWindow, "This open copy can no longer be saved safely. Use File > Dump Lesson XML to preserve your work, then reopen the lesson to load the latest database version.", "Lesson Not Saved", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return false;
                }

                // flush any pending Scribe change logs for the just-confirmed ownership.
                ChangeLogManager.FlushPendingChangeLogsForLesson(lesson);
            }
            catch (Exception ex) //Lock
            {
                MessageBox.Show(Application.Current?.MainWindow, $"There was a problem aquiring the lock status of this lesson.  Someone may currently be using this lesson.\n" +
                    $"You may wish to use the 'Dump Lesson XML' command to save your existing data.  Check with your administrator for further information.\n\nError: {ex.Message}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            // StoryboardCount is the sum of every map's `Length`. For example, maps of length 3
            // and 5 store 8.
            var maps = lesson.Maps;
            snLength = 0;
            foreach (var m in maps)
                snLength += m.Length;
            lesson.Properties.SetInt("StoryboardCount", snLength);
            // `DateTime.Now.ToString()` records local time in the current culture's format.
            lesson.Properties.SetString("ModifiedDate", DateTime.Now.ToString());
            lesson.Properties.SetString("ModifiedBy", Database.CurrentUser);

            // An empty classification removes the property instead of storing an empty value. Only
            // the exact empty string takes this branch.
            if (lesson.Classification == "")
                lesson.Properties.Remove("Classification");
            else
                lesson.Properties.SetString("Classification", lesson.Classification);

            // The same `xString` is both written and later compared with the read-back data, so
            // serialization happens once.
            var xString = lesson.ToXmlString(true, updateObjectIDs: true);
            try
            {
                // Ownership is checked again right before writing because time passes between the
                // earlier checks and here. This failure returns false without a message.
                if (StateData.Lesson != lesson || !StateData.RefreshLessonWriteAccess())
                    return false;

                // The lesson body XML and the properties XML are written together in one call.
                Database.Lessons.SaveData(lesson.LessonID, xString, lesson.Properties.ToXmlString(true));
            }
            catch (Exception ex)
            {
                MessageBox.Show(Application.Current?.MainWindow, $"There was an error while saving this lesson to the database.\n\nYou may wish to use the 'Dump Lesson XML' command to save your existing data.  " +
                    $"Check with your administrator for further information.\n\nError: {ex.Message}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            //Validation check
            try
            {
                // Verification first confirms the lesson still exists, then requires exact string
                // equality with what was sent. Any difference, even whitespace, counts as a
                // mismatch.
                if (!Database.Lessons.Exists(lesson.LessonID))
                {
                    MessageBox.Show(Application.Current?.MainWindow, $"Scribe could not verify the saved lesson in the database. Saving has not been confirmed.\n\n" +
                        $"The database server or network may be unavailable. Contact IT. Keep Scribe open and use File > Dump Lesson XML to preserve a separate copy of your work.\n\nlessonID: {lesson.LessonID}", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return false;
                }
                var verifyString = Database.Lessons.GetDataXML(lesson.LessonID);
                if (xString != verifyString)
                {
                    MessageBox.Show(Application.Current?.MainWindow, $"There was a problem storing the lesson data.  The data written to the database does not match the lesson data.  You should try to save the lesson again.\n\n" +
                        $"If this problem continues, you should use the 'Dump Lesson XML' command to save your existing data, then check with your administrator for further information.", "Save Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return false;
                }
            }
            catch (Exception ex) //Lesson data
            {
                MessageBox.Show(Application.Current?.MainWindow, $"There was an error while validating the lesson data.  Lesson data may be stored incorrectly\n\n" +
                    $"You may wish to use the 'Dump Lesson XML' command to save your existing data as a backup.  Check with your administrator for further information.\n\nError: {ex.Message}", "Data Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Calls ExportConfigurationFile() if the "ConfigPath" property was set in project and its directory exists.
        /// </summary>
        public static bool ExportConfigurationFileIfPossible()
        {
            //Auto-export configuration file if the path is specified.
            if (StateData.Database == null)
                return false;

            // A missing or whitespace-only path returns false without raising an error.
            var configPath = ProjectProperties.General.GetString("ConfigPath", "");
            if (string.IsNullOrWhiteSpace(configPath))
                return false;

            // The folder check uses the detokenized path. The original tokenized path is passed on
            // because `ExportConfigurationFile` detokenizes it again itself.
            var configDir = Path.GetDirectoryName(DetokenizePath(configPath));
            if (string.IsNullOrWhiteSpace(configDir) || !Directory.Exists(configDir))
                return false;

            // Exceptions from the export propagate to the caller, so true means the file was
            // written.
            ExportConfigurationFile(configPath);
            return true;
        }

        /// <summary>
        /// Serializes the project's properties to JSON and writes them to the path specified by key "ConfigPath" in the project.
        /// </summary>
        /// <exception cref="ArgumentException"></exception>
        public static void ExportConfigurationFile()
        {
            // This check uses `IsNullOrEmpty`, so a whitespace-only path is not rejected here and
            // goes on to the overload.
            var configPath = ProjectProperties.General.GetString("ConfigPath", "");
            if (string.IsNullOrEmpty(configPath))
                throw new ArgumentException("Configuration file path not set.");

            ExportConfigurationFile(configPath);
        }

        /// <summary>
        /// Serializes the project's properties to JSON and writes them to the given path.
        /// </summary>
        /// <param name="configFilePath">The path which the configuration file will be written.</param>
        /// <exception cref="ArgumentException"></exception>
        public static void ExportConfigurationFile(string configFilePath)
        {
            // This throws a plain Exception, not the ArgumentException used for path problems
            // below.
            if (StateData.Database == null)
                throw new Exception("Database not found.");

            var detokenizer = new Impression.Components.Detokenizer(StateData.Database);
            string filePath = detokenizer.DetokenizePath(configFilePath);

            // The configuration is built from the whole project property collection.
            var config = new ViewerConfiguration(ProjectProperties.GetCollection());
            // A path with no directory part is rejected as Invalid Path. The folder is never
            // created here; it must already exist.
            if (!string.IsNullOrWhiteSpace(Path.GetDirectoryName(filePath)))
            {
                if (!Directory.Exists(Path.GetDirectoryName(filePath)))
                    throw new ArgumentException($"Could not write configuration file to: {filePath}.\n\nError: The folder does not exist.");

                try
                {
                    File.WriteAllText(filePath, config.ToJson());
                }
                catch (Exception ex)
                {
                    // Write errors are rethrown as ArgumentException carrying the path and
                    // message, so callers handle one exception type for every path or write
                    // failure.
                    throw new ArgumentException($"Could not write configuration file to: {filePath}.\n\nError:\n{ex.Message}");
                }
            }
            else
                throw new ArgumentException($"Could not write configuration file to: {filePath}.\n\nError: Invalid Path");
        }

        /// <summary>
        /// Converts tokenized path input to a real file system/URL path using the current workset and review.
        /// </summary>
        /// <param name="path">A path however you can imagine one. Full paths wildcards and tokens are all accepted.</param>
        /// <returns>The converted path as string</returns>
        public static string DetokenizePath(string path)
        {
            // This throws rather than returning the input when no database is open.
            if (StateData.Database == null)
                throw new Exception("Database not found.");

            var detokenizer = new Impression.Components.Detokenizer(StateData.Database);
            var newPath = detokenizer.DetokenizePath(path);
            // When the detokenizer returns null, the input path is returned unchanged; otherwise
            // the result's string form is returned.
            return newPath is null ? path : newPath.ToString();
        }
    }
}
