/*
 * Turns change events from the storyboard editors, canvas editor, lesson map and storyboard
 * collection into undo/redo commands on the shared UndoRedoProcessor stack. Each change also
 * queues a pending change-log entry, raises UndoCount and RedoCount, recalculates the orphaned
 * storyboard count and notifies ConnectServerManager. Property-focus events fill in a content type
 * and pass the focused property to ConnectServerManager and the smart content assistant; losing
 * focus clears that context after a 200 ms debounce. The rest handles the window's load and close,
 * backstage navigation, and database changes, including a superuser check that discards stale
 * results by generation. It also enables or disables editing controls when the lesson lock
 * changes.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Linq;
using System.Net.Http;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Threading;
using Path = System.IO.Path;
using ImpressionScribe.Properties;
using System.Threading.Tasks;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using ImpressionCanvas;
using Impression.Editors.DataEditors;

namespace ImpressionScribe
{
    public partial class MainWindow : Fluent.RibbonWindow, INotifyPropertyChanged
    {
        /// <summary>
        /// Centralized handler called when any editor control reports a data change.
        /// </summary>
        private void OnDataChanged(object sender, DataChangedEventArgs e)
        {
            // Stays null when no branch below matches or when building the item throws; the
            // change-log call after the try then receives a null storyboard through
            // historyItem?.Storyboard.
            UndoRedo.UndoRedoItem historyItem = null;

            // A failure while building or pushing the history item only shows a warning. The
            // change log, the count notifications and the server notification after the catch
            // still run for this change.
            try
            {
                // Order matters: sender is tested as ILayoutControl, then ISequencerControl, the
                // two panels and CanvasEditor, then LessonProperties and ICanvasContainer, and
                // last by change type alone. A sender matching more than one of these is handled
                // by the first match.
                ILayoutControl layoutControl = sender as ILayoutControl;
                if (layoutControl != null)
                {
                    // Asset changes hard-cast ModifiedObject to ChildElement; any other type
                    // throws InvalidCastException, which the catch reports as a history error.
                    if (e.ChangeType == DataChangeTypes.AssetChanged)
                    {
                        ChildElement ad = (ChildElement)e.ModifiedObject;
                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, ad, layoutControl, StateData.Storyboard);
                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                    }
                    else
                    {
                        // Any other layout change is recorded against the control's whole Data
                        // collection, with MainStoryboardEditor and the parent sequencer as extra
                        // targets to refresh.
                        PersistedPropertiesCollection ppc = layoutControl.Data;
                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, ppc, layoutControl, StateData.Storyboard, MainStoryboardEditor, e.ParentSequencer);
                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                    }
                }
                else
                {
                    ISequencerControl sequencerControl = sender as ISequencerControl;
                    if (sequencerControl != null)
                    {
                        // The `as` cast yields a null target instead of throwing when
                        // ModifiedObject is not a PersistedPropertiesCollection; SourceCollection
                        // is also kept with the item.
                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, e.ModifiedObject as PersistedPropertiesCollection, sequencerControl, StateData.Storyboard, MainStoryboardEditor, null, e.SourceCollection);
                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                    }
                    else
                    {
                        Impression.Editors.DataEditors.UserControls.RemediationAndFeedbackPanel r = sender as Impression.Editors.DataEditors.UserControls.RemediationAndFeedbackPanel;
                        if (r != null)
                        {
                            // Panel edits are recorded against the current storyboard's
                            // Properties, with the panel itself as the control to refresh and no
                            // layout control.
                            historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, StateData.Storyboard.Properties, null, StateData.Storyboard, r);
                            ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                        }
                        else
                        {
                            Impression.Editors.DataEditors.UserControls.CommonPropertiesPanel c = sender as Impression.Editors.DataEditors.UserControls.CommonPropertiesPanel;
                            if (c != null)
                            {
                                // Same shape as the remediation panel: storyboard Properties as
                                // target, this panel as refresh control.
                                historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, StateData.Storyboard.Properties, null, StateData.Storyboard, c);
                                ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                            }
                            else
                            {
                                CanvasEditor canvasEditor = sender as CanvasEditor;
                                if (canvasEditor != null)
                                {
                                    // Each canvas change type picks its own target and extra data;
                                    // a canvas change type not listed in this chain creates no
                                    // history item.
                                    if (e.ChangeType == DataChangeTypes.CanvasElementMoved)
                                    {
                                        // Moves and resizes carry no property target, only the
                                        // SourceCollection holding the affected elements.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, StateData.Storyboard, canvasEditor, null, e.SourceCollection);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.CanvasElementResized)
                                    {
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, StateData.Storyboard, canvasEditor, null, e.SourceCollection);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.CanvasModified)
                                    {
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, StateData.Storyboard, canvasEditor);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.CanvasElementRotated)
                                    {
                                        // Rotation hard-casts ModifiedObject to ChildElement, so a
                                        // different object type ends in the catch.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, (ChildElement)e.ModifiedObject, null, StateData.Storyboard, canvasEditor);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.CanvasElementModified)
                                    {
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, StateData.Storyboard, canvasEditor);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.AssetChanged)
                                    {
                                        ChildElement ad = (ChildElement)e.ModifiedObject;
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, ad, null, StateData.Storyboard, canvasEditor);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.CanvasCollectionChanged)
                                    {
                                        Impression.Persistence.PersistedPropertiesCollection ppc = e.ModifiedObject as PersistedPropertiesCollection;
                                        // Unlike the other canvas cases, collection changes name
                                        // MainStoryboardEditor as the control to refresh, not the
                                        // canvas editor.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, ppc, null, StateData.Storyboard, MainStoryboardEditor, null, e.SourceCollection);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.Default)
                                    {
                                        // Uses an `as` cast, so a non-collection ModifiedObject
                                        // gives a null target without an exception.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, e.ModifiedObject as PersistedPropertiesCollection, null, StateData.Storyboard, canvasEditor);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                }
                                else
                                {
                                    if (sender is Dialogs.LessonProperties)
                                    {
                                        // Passes a null storyboard and reads Properties
                                        // null-conditionally, so lesson-properties edits are
                                        // recorded even when no storyboard is current.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, StateData.Storyboard?.Properties, null, null, sender as Dialogs.LessonProperties);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (sender is ICanvasContainer)
                                    {
                                        // Any ICanvasContainer sender is treated as a
                                        // child-element change whatever the change type, so
                                        // ModifiedObject must be a ChildElement here.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, (ChildElement)e.ModifiedObject, null, StateData.Storyboard, sender);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.LessonPropertyChanged)
                                    {
                                        // From here on only the change type is checked, so these
                                        // cases apply to any sender not matched above.
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, StateData.Storyboard);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.StoryboardPropertyChanged)
                                    {
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, StateData.Storyboard);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                    else if (e.ChangeType == DataChangeTypes.StoryboardChanged)
                                    {
                                        // Prefers the storyboard carried in NewData: if NewData is
                                        // a Storyboard the item records that one, otherwise the
                                        // current StateData.Storyboard.
                                        var sb = e.NewData as Impression.Persistence.Storyboard ?? StateData.Storyboard;
                                        historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, e.ChangeType, null, null, sb);
                                        ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));
                                    }
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // PropertyName may be null for collection-level changes, hence the "[none]"
                // placeholder.
                MessageBox.Show(this, $"Unable to add undo/redo history for this change.\n\nChange type: {e.ChangeType}\nProperty: {e.PropertyName ?? "[none]"}\n\nError: {ex.Message}", "Undo/Redo History Error", MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            // Log the change
            ChangeLogManager.AddPendingChangeLogEntry(e, historyItem?.Storyboard);

            // Raised after every change, even a failed push, so bound undo/redo buttons and
            // counters always reread the stack.
            NotifyPropertyChanged("UndoCount");
            NotifyPropertyChanged("RedoCount");
            // Then ConnectServerManager is told what changed: lesson- and storyboard-property
            // changes call LessonDataUpdated. A StoryboardChanged carrying a Storyboard passes the
            // lesson ID (empty string with no lesson) and that storyboard's SBID, and every other
            // change uses the parameterless StoryboardDataUpdated.
            UpdateOrphanedStoryboardCount();

            // Notify Connect apps that lesson data is available to be saved to the server
            if (e.ChangeType == DataChangeTypes.StoryboardPropertyChanged || e.ChangeType == DataChangeTypes.LessonPropertyChanged)
                Components.ConnectServerManager.LessonDataUpdated();
            else if (e.ChangeType == DataChangeTypes.StoryboardChanged && e.NewData is Impression.Persistence.Storyboard)
                Components.ConnectServerManager.StoryboardDataUpdated(StateData.Lesson?.LessonID ?? string.Empty, (e.NewData as Impression.Persistence.Storyboard).SBID);
            else
                Components.ConnectServerManager.StoryboardDataUpdated();
        }

        /// <summary>
        /// Refreshes the lesson map first, then records the change with an UpdateControls refresh
        /// target that pairs the sending StoryboardEditor (null if the sender is another type) with
        /// MainLessonMap. There is no try/catch here, unlike OnDataChanged.
        /// </summary>
        private void OnStoryboardDataChanged(object sender, StoryboardDataChangedEventArgs e)
        {
            MainLessonMap.UpdateStoryboard();

            UndoRedo.UndoRedoItem historyItem = new UndoRedo.UndoRedoItem(e.PropertyName, e.NewData, e.OldData, DataChangeTypes.StoryboardDataChanged, null, null, e.SB, new UpdateControls(sender as Impression.Editors.DataEditors.StoryboardEditor, MainLessonMap));
            ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));

            // The change log accepts only DataChangedEventArgs, so an equivalent one is built from
            // this event's fields with the StoryboardDataChanged type.
            ChangeLogManager.AddPendingChangeLogEntry(new Impression.Editors.DataEditors.DataChangedEventArgs(e.PropertyName, e.NewData, e.OldData, DataChangeTypes.StoryboardDataChanged), historyItem?.Storyboard);

            NotifyPropertyChanged("UndoCount");
            NotifyPropertyChanged("RedoCount");

            UpdateOrphanedStoryboardCount();

            // Notify Connect apps
            Components.ConnectServerManager.StoryboardDataUpdated();
        }

        /// <summary>
        /// Sends the focused property and its content type to ConnectServerManager and the smart
        /// content assistant; a focus loss clears both after a debounce.
        /// </summary>
        private void OnPropertyFocusChanged(object sender, PropertyFocusChangedEventArgs e)
        {
            try
            {
                // Focus counts only when a property name is present; a null argument or a blank
                // name is handled as losing focus.
                bool hasPropertyFocus = e != null && !string.IsNullOrWhiteSpace(e.PropertyName);
                // For sequencers and the remediation panel the PPC is always replaced by the
                // current storyboard's Properties, whatever the sender supplied.
                if (hasPropertyFocus && (sender is Impression.Editors.DataEditors.UserControls.AudioSequencer || sender is Impression.Editors.DataEditors.UserControls.VideoSequencer || sender is Impression.Editors.DataEditors.UserControls.RemediationAndFeedbackPanel))
                    e.PPC = StateData.Storyboard?.Properties;

                // A content type the sender already supplied is kept; only a blank one is resolved
                // from the sender type or the property value.
                if (hasPropertyFocus && string.IsNullOrWhiteSpace(e.ContentType))
                    e.ContentType = ResolveFocusContentType(sender, e);

                // Besides a property name, the collection must exist and have a non-blank Name;
                // otherwise this falls through to the delayed clear even though a property was
                // named.
                if (hasPropertyFocus && e.PPC != null && !string.IsNullOrWhiteSpace(e.PPC.Name))
                {
                    // Cancels any pending clear so a quick lose-then-gain sequence does not wipe
                    // the context that is about to be set.
                    _propertyFocusDebouncer.Cancel();

                    Components.ConnectServerManager.PropertySelected(e.PropertyName, e.PPC, e.ChildElementName, e.ContentType);
                    _smartContentAssistant?.LoadContext(e.PropertyName, e.PPC, e.ChildElementName, sender, e.ContentType);
                }
                else
                {
                    // Debounce clearing the smart context so ConnectApps don't flicker during rapid
                    // internal focus transitions within the editor controls.
                    // Priority must be ApplicationIdle so any real "Got" event, which
                    // fires at higher dispatcher priorities, gets processed first and cancels this.
                    _propertyFocusDebouncer.Debounce(200, _ =>
                    {
                        // When keyboard focus has moved into the assistant itself, its context is
                        // kept so the user can work with it.
                        if (_smartContentAssistant != null && _smartContentAssistant.IsKeyboardFocusWithin)
                            return;

                        _smartContentAssistant?.ClearContext();
                        Components.ConnectServerManager.ClearPropertySelected();
                    }, null, DispatcherPriority.ApplicationIdle, Dispatcher);
                }
            }
            catch (Exception ex)
            {
                // Focus errors are shown to the user and not rethrown to the event source.
                MessageBox.Show(ex.Message, "Focus Change Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Checks sender types in a fixed order and falls back to the property value; an empty
        /// string means the type could not be determined. OnPropertyFocusChanged calls this only
        /// when ContentType is blank, so from there the remediation panel case always yields an
        /// empty string.
        /// </summary>
        private static string ResolveFocusContentType(object sender, PropertyFocusChangedEventArgs e)
        {
            if (sender is Impression.Editors.DataEditors.UserControls.RemediationAndFeedbackPanel panel)
                return NormalizeContentType(e?.ContentType);

            if (sender is Impression.Editors.DataEditors.UserControls.AudioSequencer)
                return "audio";

            if (sender is Impression.Editors.DataEditors.UserControls.VideoSequencer)
                return "video";

            if (sender is ImpressionCanvas.CanvasGraphic)
                return "graphic";

            if (sender is ImpressionCanvas.CanvasText)
                return "text";

            if (sender is Impression.Editors.DataEditors.UserControls.Textfield || sender is Impression.Editors.DataEditors.UserControls.ScriptField)
                return "text";

            if (sender is Impression.Editors.DataEditors.UserControls.GraphicPicker)
                return "graphic";

            if (sender is Impression.Editors.DataEditors.UserControls.VideoPicker)
                return "video";

            if (sender is Impression.Editors.DataEditors.UserControls.AudioPicker)
                return "audio";

            // Only senders not matched by type reach the value-based check.
            if (TryResolveContentTypeFromValue(e, out var valueContentType))
                return valueContentType;

            return string.Empty;
        }

        /// <summary>
        /// Trims and lowercases, so " Graphic " becomes "graphic"; null or whitespace becomes an
        /// empty string.
        /// </summary>
        private static string NormalizeContentType(string contentType)
        {
            if (!string.IsNullOrWhiteSpace(contentType))
                return contentType.Trim().ToLowerInvariant();
            return string.Empty;
        }

        /// <summary>
        /// Reads the focused property's current value: any string counts as text, and an AssetData
        /// is classified by keywords in the property name.
        /// </summary>
        private static bool TryResolveContentTypeFromValue(PropertyFocusChangedEventArgs e, out string contentType)
        {
            contentType = string.Empty;

            // Without a collection or a property name there is no value to inspect.
            if (e == null || e.PPC == null || string.IsNullOrWhiteSpace(e.PropertyName))
                return false;

            var value = e.PPC.GetValue(e.PropertyName);
            if (value is string)
            {
                contentType = "text";
                return true;
            }

            // Keywords are tested in the order audio, video, graphic, so "NarrationAsset"
            // lowercases to "narrationasset", contains "narrat" and gives audio, while
            // "VideoImage" gives video because video is tested before image. An asset property
            // matching no keyword returns false.
            if (value is Impression.Persistence.AssetData)
            {
                // PropertyName was checked as non-blank above, so the ?? only guards against null.
                var name = (e.PropertyName ?? string.Empty).Trim().ToLowerInvariant();
                if (name.Contains("audio") || name.Contains("sound") || name.Contains("voice") || name.Contains("narrat"))
                {
                    contentType = "audio";
                    return true;
                }

                if (name.Contains("video") || name.Contains("movie"))
                {
                    contentType = "video";
                    return true;
                }

                if (name.Contains("graphic") || name.Contains("image") || name.Contains("picture") || name.Contains("photo"))
                {
                    contentType = "graphic";
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// ChangeInfo's string form serves as the property name, and the full Storyboards list goes
        /// into the history item along with the new and old collections.
        /// </summary>
        private void OnLessonMapChanged(object sender, LessonMapChangedEventArgs e)
        {
            UndoRedo.UndoRedoItem historyItem = new UndoRedo.UndoRedoItem(e.ChangeInfo?.ToString(), e.NewCollection, e.OldCollection, e.ChangeType, null, null, e.Storyboard, sender, null, null, e.Storyboards);
            ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));

            // Destination changes and global replaces log ChangeInfo as the new data; every other
            // lesson-map change logs the affected storyboard.
            if (e.ChangeType == DataChangeTypes.StoryboardDestinationChanged || e.ChangeType == DataChangeTypes.GlobalReplace)
                ChangeLogManager.AddPendingChangeLogEntry(new Impression.Editors.DataEditors.DataChangedEventArgs(null, e.ChangeInfo, null, e.ChangeType), historyItem?.Storyboard);
            else
                ChangeLogManager.AddPendingChangeLogEntry(new Impression.Editors.DataEditors.DataChangedEventArgs(null, e.Storyboard, null, e.ChangeType), historyItem?.Storyboard);

            NotifyPropertyChanged("UndoCount");
            NotifyPropertyChanged("RedoCount");

            UpdateOrphanedStoryboardCount();
        }

        /// <summary>
        /// The orphaned count is updated for every change type, but only deletions and additions
        /// create history and log entries.
        /// </summary>
        private void OnStoryboardCollectionChanged(object sender, StoryboardCollectionChangedEventArgs e)
        {
            UpdateOrphanedStoryboardCount();

            if (e.ChangeType == DataChangeTypes.StoryboardDeleted)
            {
                // Both branches pass the affected collection in the same argument position, so
                // only ChangeType tells the two kinds of history item apart.
                UndoRedo.UndoRedoItem historyItem = new UndoRedo.UndoRedoItem(null, null, e.RemovedCollection, e.ChangeType, null, null, StateData.Storyboard, sender);
                ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));

                ChangeLogManager.AddPendingChangeLogEntry(new Impression.Editors.DataEditors.DataChangedEventArgs(null, e.RemovedCollection, null, e.ChangeType), historyItem?.Storyboard);               
            }
            else if (e.ChangeType == DataChangeTypes.StoryboardAdded)
            {
                UndoRedo.UndoRedoItem historyItem = new UndoRedo.UndoRedoItem(null, null, e.AddedCollection, e.ChangeType, null, null, StateData.Storyboard, sender);
                ImpressionScribe.UndoRedo.UndoRedoProcessor.UndoRedoStack.Push(new UndoRedo.DataUpdateCommand(historyItem));

                ChangeLogManager.AddPendingChangeLogEntry(new Impression.Editors.DataEditors.DataChangedEventArgs(null, e.AddedCollection, null, e.ChangeType), historyItem?.Storyboard);              
            }
        }

        private void OnStoryboardEditorCommandRequest(object Sender, CommandRequestEventArgs e)
        {
        }

        /// <summary>
        /// Calls the parameterless SaveLesson overload.
        /// </summary>
        private void OnSaveLessonClick(object sender, EventArgs e)
        {
            SaveLesson();
        }

        private void OnMainWindowLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Starts loading the startup project before the rest of setup. The catch below
                // calls CompleteStartupProjectLoad so that load is closed out even when a later
                // step throws.
                BeginStartupProjectLoad();

                Components.LiveServerViewer = _livePreviewViewer;

                if (_mainRibbon?.QuickAccessToolBar != null)
                    _mainRibbon.QuickAccessToolBar.Margin = new Thickness(14, 0, 0, 0);

                // Shuts down the smart content assistant once the window has closed.
                Closed += (s, args) => ShutDownSmartContentAssistant();
                RegisterHelpApplication();

                // The loader receives the reference manager and OnApplicationLoaded as its
                // completion callback.
                ApplicationLoader loader = new ApplicationLoader(_referenceManager, OnApplicationLoaded);

                // Restores the placement that OnMainWindowClosing stores in settings.
                WindowPlacement.SetPlacement(this, Properties.Settings.Default.MainWindowPlacement);

                // Centers the splash over the window after placement is restored: with Left 100,
                // Width 1200 and splash Width 400, the splash Left is 100 + (1200 − 400) / 2 =
                // 500.
                Dialogs.SplashWindow sw = ((App)Application.Current).SplashWindowInstance;
                if (sw != null)
                {
                    sw.Owner = this;
                    sw.WindowStartupLocation = WindowStartupLocation.Manual;
                    sw.Left = this.Left + (this.Width - sw.Width) / 2;
                    sw.Top = this.Top + (this.Height - sw.Height) / 2;
                }
            }
            catch (Exception ex)
            {
                CompleteStartupProjectLoad();
                MessageBox.Show(this, ex.Message, "Main Window", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Each early return sets Cancel, so the window stays open when the user declines, a save
        /// fails or any step throws.
        /// </summary>
        private void OnMainWindowClosing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            try
            {
                bool skipLessonSave = false;

                // With the database connection lost while a lesson is open, the user must confirm
                // closing without saving; No is the default.
                if (StateData.Lesson != null && _writeLockConnectionUnavailable)
                {
                    var discardResult = MessageBox.Show(this,
                        "The database connection is unavailable. Close Scribe without saving?\n\nUnsaved changes will be discarded. Any save already in progress may have an uncertain result, and database locks may remain.\n\nChoose No to keep working, restore the connection, or use File > Dump Lesson XML to preserve a separate copy before exiting.",
                        "Close Without Saving?",
                        MessageBoxButton.YesNo,
                        MessageBoxImage.Warning,
                        MessageBoxResult.No);

                    if (discardResult != MessageBoxResult.Yes)
                    {
                        e.Cancel = true;
                        return;
                    }

                    // Skips only the lesson save and close; help, server and settings cleanup
                    // still run below.
                    skipLessonSave = true;
                }

                // Warns when ConnectServerManager reports the "$REPORT_GENERATOR" application as
                // still running; answering No keeps the window open.
                if (Components.ConnectServerManager != null && Components.ConnectServerManager.ServerInstance.ApplicationIsRunning("$REPORT_GENERATOR"))
                {
                    if (MessageBox.Show(this, "The Report Generator is still open.  You may have unsaved data.  Do you want to proceed?", "Active Application Warning", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                    {
                        e.Cancel = true;
                        return;
                    }
                }

                // Save lesson if it's open.
                if (StateData.Lesson != null && !skipLessonSave)
                {
                    if (Settings.Default.Preferences != null)
                    {
                        // Saves only for the storyboardChanged and lessonClosed autosave settings.
                        // With other settings, or when CanOfferLessonSave is false, the lesson
                        // closes without a save, and a failed save cancels the close.
                        if (Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.storyboardChanged || Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.lessonClosed)
                        {
                            if (StateData.CanOfferLessonSave() && !SaveLesson(StateData.Lesson))
                            {
                                e.Cancel = true;
                                return;
                            }
                        }
                    }

                    LessonInitializer.CloseLesson();
                }

                // Clean up help window
                HelpProvider.SetHelpOpener(null);
                // Help cleanup: the help opener is cleared before the host is disposed.
                _helpWindowHost.Dispose();

                // Clean up the connect server.
                if (Components.ConnectServerManager != null)
                    Components.ConnectServerManager.CloseAll();

                // Save window settings and persisted docking state
                Properties.Settings.Default.MainWindowPlacement = WindowPlacement.GetPlacement(this);
                // Window placement and dock layout are stored before the single Settings.Save call
                // below.
                SaveDockLayout();

                Properties.Settings.Default.Save();
            }
            catch (Exception ex)
            {
                // Any failure cancels the close and is reported through DatabaseFailure with true
                // as its third argument.
                e.Cancel = true;
                DatabaseFailure.Report("close Scribe", ex, true);
            }
        }

        /// <summary>
        /// Closes the backstage, shows the course editor modally and refreshes the recent list only
        /// when the dialog returns true. ProjectTitle is raised whatever the dialog result.
        /// </summary>
        private void OnNavigateToCourseEditor(object sender, RoutedEventArgs e)
        {
            this.RibbonBackstage.IsOpen = false;

            Dialogs.CourseEditorDialog coursesDialog = new Dialogs.CourseEditorDialog();
            coursesDialog.ShowDialog();

            if (coursesDialog.DialogResult != null)
            {
                if ((bool)coursesDialog.DialogResult)
                {
                    this.RecentListDisplay.Refresh();
                }
            }

            this.NotifyPropertyChanged("ProjectTitle");
        }

        /// <summary>
        /// Marks the static ProjectLoader load type as New, then runs project initialization.
        /// Afterwards the backstage closes if a lesson is open, or the open-lesson tab is selected.
        /// </summary>
        private async void OnNewDatabaseLoaded(object sender, EventArgs e)
        {
            Dialogs.ProjectLoader.ProjectLoadType = Dialogs.ProjectLoader.ProjectLoadTypes.New;
            await InitializeProject(Dialogs.ProjectLoader.ProjectLoadTypes.Unknown);
            this.NotifyPropertyChanged("IsAdministrator");
            if (StateData.Lesson != null)
                this.RibbonBackstage.IsOpen = false;
            else
                _backstageTabs.SelectedItem = _openLessonTabItem;
        }

        /// <summary>
        /// Passes the load type chosen in the recent list to initialization, then refreshes the
        /// administrator and superuser bindings.
        /// </summary>
        private async Task OnDatabaseLoadedFromRecentList(object sender, DatabaseLoadedEventArgs e)
        {
            await InitializeProject(e.ProjectLoadType);
            this.NotifyPropertyChanged("IsAdministrator");
            this.NotifyPropertyChanged("IsSuperUser");
        }

        private void OnProjectOpened(object sender, EventArgs e)
        {
            if (StateData.Lesson != null)
            {
                this.RibbonBackstage.IsOpen = false;
            }
            else
            {
                // Rereads the tab's IsEnabled binding before selecting it, so the newly opened
                // project's state is reflected.
                _openLessonTabItem.GetBindingExpression(IsEnabledProperty)?.UpdateTarget();
                _backstageTabs.SelectedItem = _openLessonTabItem;
            }
        }

        private void OnLessonLoadedFromRecentList(object sender, EventArgs e)
        {
            this.RibbonBackstage.IsOpen = false;
        }

        private void OnDatabaseChanged(object sender, EventArgs e)
        {
            // Started without awaiting, so the notifications below run at once while the superuser
            // check continues in the background.
            RefreshSuperuserAccessAsync();
            this.NotifyPropertyChanged("ConnectApps");
            // Title, administrator and welcome-tab updates are skipped when no database is set.
            if (StateData.Database != null)
            {
                this.NotifyPropertyChanged("ProjectTitle");
                this.NotifyPropertyChanged("IsAdministrator");
                UpdateWelcomeTabVisibility();
            }
        }

        /// <summary>
        /// Each call takes a new generation number and shows IsSuperUser as false until its check
        /// finishes. A result is applied only if no later call has started and the database is
        /// unchanged. If call A holds generation 1 and call B holds 2, A's late result fails the
        /// check and is dropped.
        /// </summary>
        private async Task RefreshSuperuserAccessAsync()
        {
            int generation = ++_superuserRefreshGeneration;
            var database = StateData.Database;
            _superuserDatabase = database;
            _isSuperuser = false;
            NotifyPropertyChanged("IsSuperUser");

            var sql = database as SQLContentDatabase;
            // Databases other than SQLContentDatabase, or one without a connector, leave superuser
            // access false.
            if (sql?.Connector == null)
                return;

            bool allowed = false;
            try
            {
                // Runs the connector query on the thread pool so the UI thread is not blocked; an
                // exception is reported and counts as no access.
                allowed = await Task.Run(() => sql.Connector.IsSuperuser(sql.Connector.CurrentUser));
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("check superuser access", ex, false);
            }

            if (generation != _superuserRefreshGeneration || !ReferenceEquals(database, StateData.Database))
                return;

            _isSuperuser = allowed;
            NotifyPropertyChanged("IsSuperUser");
        }

        /// <summary>
        /// Uses CurrentStoryboard, still the previous one, to compare SBIDs: a switch to a
        /// different storyboard can trigger autosave, and the same storyboard only refreshes the
        /// lesson map. CurrentStoryboard is updated last, and an exception from its setter is shown
        /// to the user.
        /// </summary>
        private void OnStoryboardChanged(object sender, EventArgs e)
        {
            if (StateData.Storyboard != null)
            {
                if (CurrentStoryboard == null || CurrentStoryboard.SBID != StateData.Storyboard.SBID)
                {
                    if (Settings.Default.Preferences != null && Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.storyboardChanged)
                    {
                        // Started without awaiting, so the storyboard switch continues while the
                        // autosave runs.
                        AutosaveAfterLockCheckAsync();
                    }
                }

                if (CurrentStoryboard != null && CurrentStoryboard.SBID == StateData.Storyboard.SBID)
                {
                    MainLessonMap.UpdateStoryboard();
                }
            }

            try
            {
                CurrentStoryboard = StateData.Storyboard;
            }
            catch(Exception ex)
            {
                MessageBox.Show(ex.Message);
            }           
        }

        /// <summary>
        /// Drops the help connect app and hosted help before ConnectServerManager switches
        /// databases.
        /// </summary>
        private void OnConnectServerDatabaseChanging(object sender, EventArgs e)
        {
            _helpConnectApp = null;
            HelpProvider.ClearHostedHelp();
        }

        private void OnLessonLockChanged(object sender, EventArgs e)
        {
            // Dispatcher.Invoke runs the update on the window's thread and waits for it, so
            // controls are touched only from that thread whatever thread raised the event.
            Dispatcher.Invoke(() =>
            {
                // Two separate flags: a lost write lock disables the editing surfaces, and the
                // editable flag drives the buttons that need write permission. A lesson that is
                // read-only without a lost lock keeps the editors enabled but disables Add and the
                // XML editor.
                bool canEdit        = StateData.LessonIsEditable;
                bool lostWriteLock  = StateData.LessonWriteLockLost;

                // Only lock down the editing surface when we've positively confirmed
                // someone else holds the write lock.
                MainStoryboardEditor.IsEnabled = !lostWriteLock;
                MainLessonMap.IsEnabled        = !lostWriteLock;
                if (_canvasEditorDialog != null)
                    _canvasEditorDialog.IsEnabled = !lostWriteLock;
                if (_lessonPropertiesDialog != null)
                    _lessonPropertiesDialog.IsEnabled = !lostWriteLock;

                ExtensionApplicationsGroup.IsEnabled = canEdit;

                // Controls that require write permission
                AddStoryboardSelector.IsEnabled      = canEdit;
                btnStoryboardXMLEditor.IsEnabled     = canEdit;

                Binding stbSelectedBinding = new Binding("LessonMapStoryboardSelected")
                {
                    Source = MainLessonMap
                };

                // When editing is not allowed, DuplicateButton receives a local value, which
                // replaces any one-way binding on it. When editing is allowed, the button is bound
                // again to MainLessonMap's LessonMapStoryboardSelected.
                if (canEdit == false)
                    DuplicateButton.IsEnabled = StateData.LessonIsEditable;
                else
                    DuplicateButton.SetBinding(UIElement.IsEnabledProperty, stbSelectedBinding);
            });
        }

        private void OnStoryboardTypesChanged(object sender, EventArgs e)
        {
            // Layouts are updated before the storyboard list is reloaded from ProjectProperties.
            LayoutManager.UpdateLayouts();
            StoryboardsList = ProjectProperties.StoryboardList;
        }

    }
}
