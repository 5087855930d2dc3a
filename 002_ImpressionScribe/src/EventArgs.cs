/*
 * Registers a bundled sample project database with a reference manager and defines the event
 * argument types that carry data for the application's events. Seeding looks for the database file
 * in three places and checks whether a reference to it already exists by comparing full paths.
 * Only then does it add a reference, and it checks the list again afterwards. The argument classes
 * store their constructor values as given. Most expose them through protected setters, a few
 * through public setters or a public field, and two replace a null argument with an empty value.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Dynamic;
using System.IO;
using System.Linq;
using System.Windows;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using Persistence = Impression.Persistence;
namespace ImpressionScribe
{
    /// <summary>
    /// Holds no state, so every call searches the disk and the manager's list afresh.
    /// </summary>
    internal static class GettingStartedProject
    {
        /// <summary>
        /// Used both as the folder name in each candidate path and as the base of the database file
        /// name.
        /// </summary>
        internal const string ProjectName = "Getting Started with Impression Scribe";
        private const string DatabaseFileName = ProjectName + ".mdb";

        /// <summary>
        /// Registers the bundled sample database with the reference manager when it is not already
        /// listed. Returns true when a matching reference exists afterwards, and false on a null
        /// manager, a missing file or any exception.
        /// </summary>
        internal static bool TrySeed(ReferenceManager referenceManager)
        {
            if (referenceManager == null)
            {
                return false;
            }

            try
            {
                // A null or blank result means no candidate file exists, which is reported as
                // false rather than as an error.
                string databasePath = FindDatabasePath();
                if (string.IsNullOrWhiteSpace(databasePath))
                {
                    return false;
                }

                // Already registered, so return without adding a duplicate reference on later
                // starts.
                if (referenceManager.GetDatabaseReferences().Any(reference => IsReferenceTo(reference, databasePath)))
                {
                    return true;
                }

                referenceManager.Add(new MDBContentDatabase(databasePath));
                // Checks the list again instead of trusting Add, so the result reflects what the
                // manager actually holds.
                return referenceManager.GetDatabaseReferences().Any(reference => IsReferenceTo(reference, databasePath));
            }
            catch (Exception ex)
            {
                // Logged with the exception's full text and turned into false, so no exception
                // leaves TrySeed.
                Trace.TraceError("[GettingStartedProject] Could not seed bundled project: " + ex);
                return false;
            }
        }

        /// <summary>
        /// Returns the first candidate that exists on disk, or null when none do. Order sets
        /// priority: the folder beside the executable, then the shared application data folder,
        /// then the installer folder three levels up from the base directory.
        /// </summary>
        private static string FindDatabasePath()
        {
            string baseDirectory = AppDomain.CurrentDomain.BaseDirectory;
            string commonApplicationData = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);

            // The array is built in full before the search. A GetFullPath exception on the last
            // entry therefore reaches TrySeed's catch even when an earlier file exists.
            string[] candidates =
            {
                Path.Combine(baseDirectory, ProjectName, DatabaseFileName),
                Path.Combine(commonApplicationData, "Sybemex", "Impression", "Scribe", ProjectName, DatabaseFileName),
                Path.GetFullPath(Path.Combine(baseDirectory, "..", "..", "..", "Installer", ProjectName, DatabaseFileName))
            };

            // File.Exists returns false rather than throwing for unusable paths, so the search
            // itself does not fail.
            return candidates.FirstOrDefault(File.Exists);
        }

        /// <summary>
        /// Only Impression2 references can match. Paths are compared after full normalisation and
        /// ignoring case, so "C:\A\..\A\x.mdb" matches "c:\a\x.mdb".
        /// </summary>
        private static bool IsReferenceTo(DatabaseReference reference, string databasePath)
        {
            // A null reference or any other database type is never a match.
            if (reference == null || reference.DatabaseType != DatabaseTypes.Impression2)
            {
                return false;
            }

            try
            {
                // A null Location becomes an empty string, which GetFullPath rejects, so that case
                // falls through to the catch.
                return string.Equals(Path.GetFullPath(reference.Location ?? string.Empty), Path.GetFullPath(databasePath), StringComparison.OrdinalIgnoreCase);
            }
            catch
            {
                // Falls back to comparing the raw strings while ignoring case, so a reference with
                // no location never matches.
                return string.Equals(reference.Location, databasePath, StringComparison.OrdinalIgnoreCase);
            }
        }
    }
    /// <summary>
    /// Carries one storyboard in sb. Its protected setter means only the constructor or a subclass
    /// sets it.
    /// </summary>
    public class StoryboardChangeEventArgs : EventArgs
    {
        public Persistence.Storyboard sb { get; protected set; }

        public StoryboardChangeEventArgs(Persistence.Storyboard storyboard)
        {
            sb = storyboard;
        }
    }

    /// <summary>
    /// Sealed, with get-only properties, so the values are fixed at construction. OldStoryboard is
    /// stored without a null check and may be null.
    /// </summary>
    public sealed class StoryboardUpdatedEventArgs : EventArgs
    {
        public string Sbid { get; }
        public Persistence.Storyboard OldStoryboard { get; }

        public StoryboardUpdatedEventArgs(string sbid, Persistence.Storyboard oldStoryboard)
        {
            // A null id is stored as an empty string, so handlers can use Sbid without a null
            // check.
            Sbid = sbid ?? string.Empty;
            OldStoryboard = oldStoryboard;
        }
    }

    public class DatabaseLoadedEventArgs : EventArgs
    {
        /// <summary>
        /// A public field rather than a property, so handlers can overwrite the load type.
        /// </summary>
        public Dialogs.ProjectLoader.ProjectLoadTypes ProjectLoadType;

        public DatabaseLoadedEventArgs(Dialogs.ProjectLoader.ProjectLoadTypes projectLoadType)
        {
            ProjectLoadType = projectLoadType;
        }
    }

    /// <summary>
    /// Contents is stored as passed, including null.
    /// </summary>
    public class EditorSaveRequestEventArgs : EventArgs
    {
        public ITemplateContent Contents { get; protected set; }

        public EditorSaveRequestEventArgs(ITemplateContent contents)
        {
            Contents = contents;
        }
    }

    /// <summary>
    /// Carries the new and old map collections, the storyboard collection and one storyboard for a
    /// map change, all stored without checks.
    /// </summary>
    public class LessonMapChangedEventArgs : EventArgs
    {
        public LessonMapCollection NewCollection { get; protected set; }
        public LessonMapCollection OldCollection { get; protected set; }
        public StoryboardCollection Storyboards { get; protected set; }
        public DataChangeTypes ChangeType { get; protected set; }
        public Persistence.Storyboard Storyboard { get; protected set; }

        /// <summary>
        /// The only public setter in this class, so the extra change data can be replaced after
        /// construction.
        /// </summary>
        public object ChangeInfo { get; set; }

        /// <summary>
        /// When left out, ChangeType defaults to DataChangeTypes.All and changeInfo to null.
        /// </summary>
        public LessonMapChangedEventArgs(LessonMapCollection newCollection, LessonMapCollection oldCollection, StoryboardCollection storyboards, Persistence.Storyboard storyboard, DataChangeTypes changeType = DataChangeTypes.All, object changeInfo = null)
        {
            NewCollection = newCollection;
            OldCollection = oldCollection;
            Storyboards = storyboards;
            ChangeType = changeType;
            Storyboard = storyboard;
            ChangeInfo = changeInfo;
        }
    }

    public class StoryboardCollectionChangedEventArgs : EventArgs
    {
        public StoryboardCollection AddedCollection { get; protected set; }
        public StoryboardCollection RemovedCollection { get; protected set; }
        public DataChangeTypes ChangeType { get; protected set; }

        /// <summary>
        /// Both collections default to null, so a handler must check each one before use.
        /// ChangeType again defaults to All.
        /// </summary>
        public StoryboardCollectionChangedEventArgs(StoryboardCollection addedCollection = null, StoryboardCollection removedCollection = null, DataChangeTypes changeType = DataChangeTypes.All)
        {
            AddedCollection = addedCollection;
            RemovedCollection = removedCollection;
            ChangeType = changeType;
        }
    }

    /// <summary>
    /// Carries the title of the storyboard being converted and a text for the step being taken.
    /// </summary>
    public class StoryboardLayoutConversionStartEventArgs : EventArgs
    {
        public string StoryboardTitle { get; protected set; }
        public string Action { get; protected set; }

        public StoryboardLayoutConversionStartEventArgs(string storyboardTitle, string action)
        {
            StoryboardTitle = storyboardTitle;
            Action = action;
        }
    }

    /// <summary>
    /// Status uses the converter's own StoryboardConversionStatus type.
    /// </summary>
    public class StoryboardLayoutConversionCompleteEventArgs : EventArgs
    {
        public string StoryboardTitle { get; protected set; }
        public string Layout { get; protected set; }
        public TemplateLayoutConverter.StoryboardConversionStatus Status { get; protected set; }

        public StoryboardLayoutConversionCompleteEventArgs(string storyboardTitle, string layout, TemplateLayoutConverter.StoryboardConversionStatus status)
        {
            StoryboardTitle = storyboardTitle;
            Layout = layout;
            Status = status;
        }
    }

    /// <summary>
    /// Carries only a success flag, with no error detail.
    /// </summary>
    public class DatabaseConversionCompleteEventArgs : EventArgs
    {
        public bool Success { get; protected set; }

        public DatabaseConversionCompleteEventArgs(bool success)
        {
            Success = success;
        }
    }

    public class StoryboardConversionStatusEventArgs : EventArgs
    {
        public int NumberComplete { get; protected set; }

        /// <summary>
        /// The count is stored as passed, with no range check.
        /// </summary>
        public StoryboardConversionStatusEventArgs(int numComplete)
        {
            NumberComplete = numComplete;
        }
    }

    public class StoryboardDataConversionCompleteEventArgs : EventArgs
    {
        public bool Success { get; protected set; }
        public IList<string> Problems { get; protected set; }

        public StoryboardDataConversionCompleteEventArgs(bool success, IList<string> problems = null)
        {
            Success = success;
            // Problems is never null, so a missing list becomes an empty one.
            Problems = problems ?? new List<string>();
        }
    }

    /// <summary>
    /// ProjectSettings raises this with a reason such as "classification change", and the two flags
    /// tell handlers which views to refresh.
    /// </summary>
    public class LessonChangedEventArgs : EventArgs
    {
        public bool LessonMapEditorRefreshRequired { get; protected set; }
        public bool StoryboardRefreshRequired { get; protected set; }
        public string Reason { get; protected set; }

        /// <summary>
        /// Both refresh flags default to false, so a refresh only happens when the raiser asks for
        /// it.
        /// </summary>
        public LessonChangedEventArgs(bool lessonMapEditorRefreshRequired = false, bool storyboardRefreshRequired = false, string reason = "unknown reason")
        {
            LessonMapEditorRefreshRequired = lessonMapEditorRefreshRequired;
            StoryboardRefreshRequired = storyboardRefreshRequired;
            // Reason is "unknown reason" when the raiser gives none.
            Reason = reason;
        }
    }

    public class TemplateLoadMesssageChangedEventArgs : EventArgs
    {
        public string Message { get; protected set; }
        public LayoutManager.TemplateLoadMessageType MessageType { get; protected set; }

        /// <summary>
        /// The constructor takes the message type first and the text second, the reverse of the
        /// property order, so arguments must be passed in that order.
        /// </summary>
        public TemplateLoadMesssageChangedEventArgs(LayoutManager.TemplateLoadMessageType messageType, string message)
        {
            Message = message;
            MessageType = messageType;
        }
    }

    /// <summary>
    /// All three properties have public setters, so handlers can change them after construction.
    /// </summary>
    public class TemplateChangedEventArgs : EventArgs
    {
        public string Name { get; set; }
        public string Layout { get; set; }
        public string Path { get; set; }

        public TemplateChangedEventArgs(string name, string layout, string path)
        {
            Name = name;
            Layout = layout;
            Path = path;
        }
    }
    /// <summary>
    /// Layout has a public setter, so handlers can replace it.
    /// </summary>
    public class CommonLayoutChangedEventArgs : EventArgs
    {
        public string Layout { get; set; }

        public CommonLayoutChangedEventArgs(string layout)
        {
            Layout = layout;
        }

    }
    public class CommonPropertiesChangedEventArgs : EventArgs
    {
        public PersistedPropertiesCollection Props { get; set;}

        /// <summary>
        /// The collection is assigned directly, so handlers see the sender's own object.
        /// </summary>
        public CommonPropertiesChangedEventArgs(PersistedPropertiesCollection props)
        {
            Props = props;
        }
    }

    public class CanvasPropertiesChangedEventArgs : EventArgs
    {
        public PersistedPropertiesCollection Props { get; set; }

        /// <summary>
        /// As with the common properties, the collection is assigned directly and has a public
        /// setter.
        /// </summary>
        public CanvasPropertiesChangedEventArgs(PersistedPropertiesCollection props)
        {
            Props = props;
        }
    }
}
