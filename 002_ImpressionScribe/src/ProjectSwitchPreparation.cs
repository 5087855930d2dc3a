/*
 * Gets the open lesson ready to be left before another project is opened, returning null to abort
 * the switch. It checks that the current database is reachable by reading the lesson's description
 * on a background task with a time limit. If the database is unreachable, it asks whether to
 * abandon the lesson and, if so, returns that database and lesson for LoadDatabase to check.
 * Otherwise it saves an editable lesson, automatically or on request.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using Impression.DB;
using Impression.Persistence;

namespace ImpressionScribe
{
    internal sealed class ProjectSwitchPreparation
    {
        /// <summary>
        /// Set only when the user abandons an unreachable database; LoadDatabase then compares them
        /// with StateData and leaves the old lock in place.
        /// </summary>
        internal ContentDatabase AbandonedDatabase;
        internal Lesson AbandonedLesson;
        internal static async Task<ProjectSwitchPreparation> PrepareAsync(Action<string> status)
        {
            ContentDatabase database = StateData.Database; Lesson lesson = StateData.Lesson; ProjectSwitchPreparation result = new ProjectSwitchPreparation();
            if (database == null || lesson == null) return result;
            status("Checking the current lesson's database before switching projects...");
            bool available = ((Application.Current.MainWindow as MainWindow)?.CurrentLessonDatabaseUnavailable != true);
            if (available)
            {
                var check = Task.Run(() => database.Lessons.GetDescription(lesson.LessonID, true));
                // On timeout the read keeps running unawaited, and only a later fault is logged;
                // either way the database is treated as unavailable.
                try { if (await Task.WhenAny(check, Task.Delay(CheckTimeout)) != check) { check.ContinueWith(t => DatabaseFailure.Report("check the previous project", t.Exception, false), TaskContinuationOptions.OnlyOnFaulted); available = false; } else await check; }
                catch (Exception error) { DatabaseFailure.Report("check the previous project", error, false); available = false; }
            }
            // State may have changed during the await, so the switch is abandoned if the current
            // database or lesson is different.
            if (!ReferenceEquals(database, StateData.Database) || !ReferenceEquals(lesson, StateData.Lesson)) return null;
            if (!available)
            {
                if (MessageBox.Show(Application.Current.MainWindow, "The current lesson's database is unavailable. Open the other project without saving this lesson?\n\nUnsaved changes will be discarded only if the other project opens successfully. The old database lock may remain.\n\nChoose No to keep your work. You can preserve it using File > Dump Lesson XML, or contact IT to restore the connection.", "Current Database Unavailable", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) != MessageBoxResult.Yes) return null;
                result.AbandonedDatabase = database; result.AbandonedLesson = lesson; return result;
            }
            if (StateData.LessonIsEditable)
            {
                var settings = ImpressionScribe.Properties.Settings.Default.Preferences;
                // Autosave settings that save on lesson close or storyboard change save without
                // asking.
                bool save = settings != null && (settings.AutosaveFrequency == AutoSaveOptions.lessonClosed || settings.AutosaveFrequency == AutoSaveOptions.storyboardChanged);
                if (!save) { var choice = MessageBox.Show(Application.Current.MainWindow, "Your lesson may have unsaved changes. Would you like to save before opening the other project?", "Save Lesson", MessageBoxButton.YesNoCancel, MessageBoxImage.Question); if (choice == MessageBoxResult.Cancel) return null; save = choice == MessageBoxResult.Yes; }
                if (save && !HelperFunctions.SaveLesson(lesson)) return null;
            }
            return result;
        }
        /// <summary>
        /// Time limit for the reachability check; it is static and writable, so it applies to every
        /// call.
        /// </summary>
        internal static TimeSpan CheckTimeout = TimeSpan.FromSeconds(15);
    }
}
