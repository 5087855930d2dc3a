/*
 * Handles undo and redo commands for the main window, exposes undo and redo state as bindable
 * properties, opens the glossary manager and loads icons for extension buttons. Undo and redo each
 * run the shared processor, tell the connect server that storyboard data changed, raise change
 * notifications and recount orphaned storyboards. Any error appears in a message box. The glossary
 * dialog gets a save callback only for administrators. Icons load asynchronously and are applied
 * on the button's dispatcher.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using Impression;
using Impression.Editors;
using Impression.Editors.DataEditors;
using Impression.Editors.MapEditors;
using ImpressionScribe.UndoRedo;

using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;
using Xceed.Wpf.AvalonDock.Layout.Serialization;

using Impression.DB;
using Impression.DB.Tools;

using Impression.Persistence;
namespace ImpressionScribe
{
    public partial class MainWindow : Fluent.RibbonWindow, System.ComponentModel.INotifyPropertyChanged
    {
        private void OnUndoCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                // The processor runs first so the notifications and the orphan count below reflect
                // the state after the undo.
                UndoRedo.UndoRedoProcessor.ProcessUndo();
                Components.ConnectServerManager.StoryboardDataUpdated();
                NotifyPropertyChanged("UndoDescription");
                NotifyPropertyChanged("UndoCount");
                NotifyPropertyChanged("RedoCount");
                UpdateOrphanedStoryboardCount();
            }
            catch (Exception ex) { System.Windows.MessageBox.Show(ex.Message, "Undo Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error); }
        }

        private void OnRedoCommandExecuted(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                // Same sequence as undo: change the stack, then refresh everything that depends on
                // it.
                UndoRedo.UndoRedoProcessor.ProcessRedo();
                Components.ConnectServerManager.StoryboardDataUpdated();
                NotifyPropertyChanged("UndoDescription");
                NotifyPropertyChanged("UndoCount");
                NotifyPropertyChanged("RedoCount");
                UpdateOrphanedStoryboardCount();
            }
            catch (Exception ex) { System.Windows.MessageBox.Show(ex.Message, "Redo Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error); }
        }

        private void OnSaveSelected(object sender, ExecutedRoutedEventArgs e)
        {
            SaveLesson(false);
        }

        /// <summary>
        /// These read the processor on every get; bound controls only refresh when a change
        /// notification is raised for them.
        /// </summary>
        public UndoRedoDescription UndoDescription
        {
            get { return UndoRedoProcessor.UndoDescription; }
        }

        public UndoRedoDescription RedoDescription
        {
            get { return UndoRedoProcessor.RedoDescription; }
        }

        public int UndoCount
        {
            get { return UndoRedoProcessor.UndoRedoStack.UndoCount; }
        }

        public int RedoCount
        {
            get { return UndoRedoProcessor.UndoRedoStack.RedoCount; }
        }

        private void OnGlossaryManagerClick(object sender, RoutedEventArgs e)
        {
            var database = StateData.Database;
            // The glossary comes from the cached project properties, with a new empty collection
            // passed as the fallback.
            var projectProperties = ProjectProperties.GetCollection();
            var currentGlossary = projectProperties.GetPPC(
                "Glossary",
                new PersistedPropertiesCollection("properties"));

            // Stays null for non-administrators, so the dialog receives no save action.
            Action<PersistedPropertiesCollection> saveGloss = null;
            if (IsAdministrator)
            {
                saveGloss = glossValues =>
                {
                    // The database captured when the dialog opened is compared with the current
                    // one at save time, so a project switch or lost rights while the dialog is
                    // open aborts the save.
                    if (!ReferenceEquals(database, StateData.Database) || !IsAdministrator)
                        throw new InvalidOperationException("The project changed or administrator access is no longer available.");

                    // Reads fresh properties from the database, replaces only the Glossary entry,
                    // saves, and then updates the cache. Other settings are therefore taken from
                    // the stored copy, not the cache.
                    var liveProjectProperties = database.Course.GetProjectProperties();
                    liveProjectProperties.SetPPC("Glossary", glossValues);
                    database.Course.SaveProjectProperties(liveProjectProperties);
                    ProjectProperties.SetCollection(liveProjectProperties);

                    // The settings are already saved at this point, so an export failure is
                    // wrapped in a message that says so.
                    try { HelperFunctions.ExportConfigurationFileIfPossible(); }
                    catch (Exception ex) { throw new InvalidOperationException("Project settings were saved, but config.json could not be exported. Export it again from Project Settings. " + ex.Message, ex); }
                };
            }

            var glossDlg = new Dialogs.GlossaryManager(currentGlossary, saveGloss) { Owner = this };
            glossDlg.ShowDialog();
        }


        /// <summary>
        /// Static, so every window shares one provider.
        /// </summary>
        private static readonly ExtensionIconProvider ExtensionIcons = new ExtensionIconProvider();

        /// <summary>
        /// Async void, so every exception is caught and traced as a warning; a failure leaves the
        /// button's current icons in place.
        /// </summary>
        private async void LoadExtensionIcon(Fluent.Button button, ChildElement app)
        {
            try
            {
                // Created only for the first path that contains '%' while a database is open, then
                // reused for the second path.
                Impression.Components.Detokenizer tokenizer = null;
                Func<string, string> resolveLocation = path =>
                {
                    // Blank paths and any resolution error both yield an empty string rather than
                    // an exception.
                    if (string.IsNullOrWhiteSpace(path))
                        return string.Empty;
    
                    try
                    {
                        var value = path;
                        if (path.IndexOf('%') >= 0 && StateData.Database != null)
                        {
                            tokenizer = tokenizer ?? new Impression.Components.Detokenizer(StateData.Database);
                            value = tokenizer.DetokenizeString(path);
                        }
                        return ExtensionIconProvider.ResolveLocation(value,
                            AppDomain.CurrentDomain.BaseDirectory);
                    }
                    catch { return string.Empty; }
                };
    
                var runtimeLocation = resolveLocation(app.GetString("ApplicationFilename", ""));
                var iconLocation = resolveLocation(app.GetString("IconFilename", ""));
                var icon = await ExtensionIcons.LoadAsync(
                    runtimeLocation,
                    app.GetInt("ApplicationType", 1) == 1,
                    iconLocation);
                // Nothing is applied when no icon was produced or the UI is shutting down.
                if (icon == null || button.Dispatcher.HasShutdownStarted) return;
    
                // The image is assigned through the button's dispatcher because the continuation
                // after the await may not run on the UI thread; one source serves both the 32 and
                // 16 pixel sizes.
                await button.Dispatcher.InvokeAsync(() =>
                {
                    button.LargeIcon = new Image { Source = icon, Width = 32, Height = 32 };
                    button.Icon = new Image { Source = icon, Width = 16, Height = 16 };
                });
            }
            catch (Exception ex)
            {
                Trace.TraceWarning("[Extension icon] " + ex.Message);
            }
        }

        public enum StoryboardCategories
        {
            /// <summary>
            /// Values run from 0 to 7, with -1 kept for unknown.
            /// </summary>
            unknown = -1,
            interaction = 0,
            layout = 1,
            menu = 2,
            question = 3,
            presentation = 4,
            simulation = 5,
            container = 6,
            other = 7
        }
    }
}
