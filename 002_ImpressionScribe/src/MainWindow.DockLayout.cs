/*
 * Wires the main window to project and lesson events, routes ribbon and welcome-page commands to
 * backstage tabs, and saves and restores the AvalonDock panel layout. Most project handlers
 * re-read ProjectProperties into the storyboard editor, StateData and the storyboard list, then
 * raise UndoCount and RedoCount so the bindings refresh. Dock layouts are read and written through
 * an XmlLayoutSerializer whose callback maps each saved ContentId back to an existing control.
 * After every load, save or capture, RebindNamedDockLayoutItems points the window's fields at the
 * layout objects that now exist. DockingManager_OnLoaded loads the layout first and defers the
 * Notes pane setup until the dispatcher reaches Loaded priority.
 */
using ICSharpCode.AvalonEdit.Highlighting;
using Fluent;
using FontAwesome.WPF;
using Impression.Components;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using ImpressionCanvas;
using ImpressionScribe.AI;
using ImpressionScribe.Dialogs;
using ImpressionScribe.UndoRedo;
using ImpressionScribe.UserControls;
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Data;
using System.Data.OleDb;
using System.Drawing.Drawing2D;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Timer = System.Timers.Timer;
using WpfMouseEventHandler = System.Windows.Input.MouseEventHandler;
using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;
using Xceed.Wpf.AvalonDock.Layout.Serialization;
using CytaRio = cytaRio;
using System.Windows.Media.Animation;

namespace ImpressionScribe
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : RibbonWindow, INotifyPropertyChanged
    {
        #region Construction

        /// <summary>
        /// Replaces StateData.ProjectProps with a fresh collection from ProjectProperties instead
        /// of updating the existing one.
        /// </summary>
        void OnProjectPropertiesReady(object sender, EventArgs e)
        {
            // Load all known project properties into the object now
            StateData.ProjectProps = ProjectProperties.GetCollection();
        }

        /// <summary>
        /// Updates the storyboard editor's layouts and common layout before the storyboard list and
        /// the property collection. A missing CommonLayout setting becomes an empty string.
        /// </summary>
        void OnLayoutsChanged(object sender, EventArgs e)
        {
            MainStoryboardEditor.StoryboardLayouts = LayoutManager.Layouts;
            MainStoryboardEditor.CommonLayout = ProjectProperties.SbGeneral.GetString("CommonLayout", "");
            this.StoryboardsList = ProjectProperties.StoryboardList;
            StateData.ProjectProps = ProjectProperties.GetCollection();
        }

        /// <summary>
        /// Opening the backstage refreshes superuser access, and closing it clears any database
        /// error entries shown there.
        /// </summary>
        void OnBackstageOpenChange(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (RibbonBackstage.IsOpen)
                RefreshSuperuserAccessAsync();

            if (!RibbonBackstage.IsOpen)
                _mdbErrorDisplay.Children.Clear();
        }
        #endregion

        #region ProjectReplaced

        /// <summary>
        /// A replaced lesson resets the undo stack, so undo cannot reach actions from the previous
        /// lesson. The count notifications then show the empty stack, and the welcome tab is
        /// re-evaluated because it depends on whether a lesson is loaded.
        /// </summary>
        void OnLessonReplaced(object sender, EventArgs e)
        {
            UpdateOrphanedStoryboardCount();
            LessonStatus = "Ready";
            UndoRedoProcessor.UndoRedoStack.Reset();
            UpdateWelcomeTabVisibility();
            NotifyPropertyChanged("UndoCount");
            NotifyPropertyChanged("RedoCount");
            UpdateOrphanedStoryboardCount();
            NotifyPropertyChanged("ProjectTitle");
        }
        #endregion

        #region ProjectUpdated

        /// <summary>
        /// Edits change the undo and redo stacks, so both counts are re-raised along with the
        /// orphaned storyboard count.
        /// </summary>
        void OnLessonUpdated(object sender, EventArgs e)
        {
            NotifyPropertyChanged("UndoCount");
            NotifyPropertyChanged("RedoCount");
            UpdateOrphanedStoryboardCount();
        }
        #endregion ProjectUpdated

        #region ProjectDataChanged

        /// <summary>
        /// The two refresh flags are handled independently, and the lesson map reload can be
        /// preceded by a save prompt.
        /// </summary>
        void OnLessonDataChanged(object sender, LessonChangedEventArgs e)
        {
            if (StateData.Lesson == null)
                return;

            if (e.LessonMapEditorRefreshRequired)
            {
                // Categories are resolved again only when the sender is a StoryboardLayoutEditor
                // that reports a category change.
                var editor = sender as StoryboardLayoutEditor;
                if (editor != null && editor.CategoryChanged)
                    ProjectProperties.ResolveCategories(StateData.Lesson);

                // The save prompt appears only when StateData allows it. If the user picks Yes and
                // the save returns false, the handler stops before MainLessonMap.Reload, so the
                // unsaved lesson is not discarded. Picking No goes straight on to the reload.
                if (StateData.CanOfferLessonSave())
                {
                    if (MessageBox.Show("The current lesson must be refreshed due to a " + e.Reason + ".  There may be unsaved changes to this lesson.\n\nWould you like to save now?\n\nNOTE: Selecting no could result in data loss.", "Save Lesson", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.Yes)
                    {
                        if (SaveLesson(StateData.Lesson) == false)
                            return;
                    }
                }

                MainLessonMap.Reload();
            }

            if (e.StoryboardRefreshRequired)
            {
                // Layouts are rebuilt before the storyboard list is reassigned, so the list
                // reflects the updated layouts.
                LayoutManager.UpdateLayouts();
                this.StoryboardsList = ProjectProperties.StoryboardList;

                // When the lesson map is also being reloaded, the storyboard editor's direct
                // Refresh call is skipped.
                if (!e.LessonMapEditorRefreshRequired)
                    MainStoryboardEditor.Refresh();
            }

            // Counters are refreshed once if either kind of refresh ran. Nothing is refreshed when
            // both flags are false.
            if (e.LessonMapEditorRefreshRequired || e.StoryboardRefreshRequired)
            {
                NotifyPropertyChanged("UndoCount");
                NotifyPropertyChanged("RedoCount");
                UpdateOrphanedStoryboardCount();
            }
        }
        #endregion

        #region TemplateSaved

        /// <summary>
        /// Responds to a template save only when AssetImporter confirms template administrator
        /// access.
        /// </summary>
        void OnTemplateChanged(object sender, TemplateChangedEventArgs e)
        {
            if (!AssetImporter.RequireTemplateAdministrator())
                return;

            // The folder test is a plain string equality, so paths that differ in casing or in a
            // trailing separator do not match.
            if (Path.GetDirectoryName(e.Path) == ProjectProperties.TemplatesFolder)
            {
                // A template the project already has updates its layout in place. A template that
                // is in the folder but not in the project triggers an import offer.
                if (ProjectProperties.Templates.GetPPC(e.Name) != null)
                    LayoutManager.UpdateLayout(e.Name, e.Layout, true);
                else
                {
                    if (MessageBox.Show("The template being saved is in the Templates folder, but is not included in this project.  Would you like to import this template into the current project?", "Save Template", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        // The storyboard list is re-read only when the import reports success.
                        if (AssetImporter.ImportStoryboardTemplate(e.Path, true))
                            this.StoryboardsList = ProjectProperties.StoryboardList;
                    }
                }
            }
        }
        #endregion

        #region CommonLayouutChanged

        void OnCommonLayoutChanged(object sender, CommonLayoutChangedEventArgs e)
        {
            MainStoryboardEditor.CommonLayout = ProjectProperties.SbGeneral.GetString("CommonLayout", "");
        }

        #endregion CommonLayouutChanged

        #region CommonPropsChanged

        void OnCommonPropsChanged(object sender, CommonPropertiesChangedEventArgs e)
        {
            StateData.ProjectProps = ProjectProperties.GetCollection();
        }

        /// <summary>
        /// Raising the description when the tooltip opens makes the binding fetch the current undo
        /// text just before it is shown.
        /// </summary>
        private void OnUndoToolTipOpened(object sender, RoutedEventArgs e)
        {
            NotifyPropertyChanged("UndoDescription");
        }

        private void OnRedoToolTipOpened(object sender, RoutedEventArgs e)
        {
            NotifyPropertyChanged("RedoDescription");
        }
        #endregion

        #region Ribbon Events

        /// <summary>
        /// Starts icmt.exe by bare file name, and this handler does not catch a failure to start
        /// it.
        /// </summary>
        private void OnLaunchICMT(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("icmt.exe");
        }

        private void OnWelcomeOpenAccessClick(object s, RoutedEventArgs e)
        {
            ShowOpenProjectBackstage(true);
        }

        private void OnWelcomeOpenSqlClick(object s, RoutedEventArgs e)
        {
            ShowOpenProjectBackstage(false);
        }

        /// <summary>
        /// Each welcome button opens the backstage first and then selects its target item at
        /// Background priority, after the pending higher-priority work from opening the backstage
        /// has run.
        /// </summary>
        private void OnWelcomeNewClick(object sender, RoutedEventArgs e)
        {
            RibbonBackstage.IsOpen = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() => _newProjectItem.IsSelected = true));
        }

        private void OnWelcomeOpenClick(object sender, RoutedEventArgs e)
        {
            RibbonBackstage.IsOpen = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() => _openProjectItem.IsSelected = true));
        }

        private void OnWelcomeRecentClick(object sender, RoutedEventArgs e)
        {
            RibbonBackstage.IsOpen = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() => _openRecentList.IsSelected = true));
        }

        private void OnWelcomeOpenLessonClick(object sender, RoutedEventArgs e)
        {
            RibbonBackstage.IsOpen = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() => _backstageTabs.SelectedItem = _openLessonTabItem));
        }

        /// <summary>
        /// Opens a modeless change-log window owned by this window, or shows an information box
        /// when either the lesson or the database is missing.
        /// </summary>
        private void OnViewLessonChangeLogClick(object sender, RoutedEventArgs e)
        {
            try
            {
                if (StateData.Lesson == null || StateData.Database == null)
                {
                    _ = MessageBox.Show(this, "No current lesson or database is available.", "Lesson Change Log", MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                var window = new LessonChangeLogWindow(StateData.Database, StateData.Lesson)
                {
                    Owner = this
                };
                window.Show();
            }
            catch (Exception ex)
            {
                _ = MessageBox.Show(this, "Error opening lesson change log:\n\n" + ex.Message, "Lesson Change Log Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Does nothing when the backstage control does not exist. Otherwise true selects the
        /// Access open item and false selects the SQL open item.
        /// </summary>
        public void ShowOpenProjectBackstage(bool defaultToAccess)
        {
            if (RibbonBackstage == null)
                return;

            RibbonBackstage.IsOpen = true;
            Dispatcher.BeginInvoke(DispatcherPriority.Background, new Action(() =>
            {
                // Simulate the default tab being selected
                _backstageTabs.SelectedItem = defaultToAccess ? _openProjectItem : _openSqlItem;
            }));
        }

        private void OnHelpGettingStarted(object s, RoutedEventArgs e) => HelpProvider.ShowHelpTopic("getting-started");

        private void OnHelpUIOverview(object s, RoutedEventArgs e) => HelpProvider.ShowHelpTopic("ui-overview");

        private void OnHelpFirstLesson(object s, RoutedEventArgs e) => HelpProvider.ShowHelpTopic("first-lesson");

        private void OnHelpTroubleshooting(object s, RoutedEventArgs e) => HelpProvider.ShowHelpTopic("troubleshooting");

        /// <summary>
        /// Derives new styles from the current document pane and tab styles so that only the tab
        /// template changes. Everything is left as it is if the DocumentTabTemplate resource or the
        /// pane style is missing.
        /// </summary>
        private void UseRoundedDocumentTabs()
        {
            var tabTemplate = TryFindResource("DocumentTabTemplate") as ControlTemplate;
            var documentPaneStyle = _dockingManager.DocumentPaneControlStyle;
            if (tabTemplate == null || documentPaneStyle == null)
                return;

            var baseTabItemStyle = FindItemContainerStyle(documentPaneStyle);
            // If the pane style has no item container style, baseTabItemStyle is null and the
            // rounded style has no base style.
            var roundedTabItemStyle = new Style(typeof(TabItem), baseTabItemStyle);
            roundedTabItemStyle.Setters.Add(new Setter(Control.TemplateProperty, tabTemplate));

            var roundedDocumentPaneStyle = new Style(typeof(Xceed.Wpf.AvalonDock.Controls.LayoutDocumentPaneControl), documentPaneStyle);
            roundedDocumentPaneStyle.Setters.Add(new Setter(ItemsControl.ItemContainerStyleProperty, roundedTabItemStyle));

            _dockingManager.DocumentPaneControlStyle = roundedDocumentPaneStyle;
        }

        /// <summary>
        /// Walks from the given style up through its BasedOn chain and returns the value of the
        /// first ItemContainerStyle setter found, so the nearest definition wins. Returns null if
        /// no style in the chain sets it, or if that setter's value is not a Style.
        /// </summary>
        private static Style? FindItemContainerStyle(Style style)
        {
            for (var current = style; current != null; current = current.BasedOn)
            {
                var itemContainerSetter = current.Setters
                    .OfType<Setter>()
                    .FirstOrDefault(x => Equals(x.Property, ItemsControl.ItemContainerStyleProperty));
                if (itemContainerSetter != null)
                    return itemContainerSetter.Value as Style;
            }

            return null;
        }

        private void DockingManager_OnLoaded(object sender, RoutedEventArgs e)
        {
            // The result is true only when a saved layout file was found, parsed and applied.
            var layoutRestored = LoadSavedDockLayout();

            // The scribehelp panel is hidden after every load, whatever state the saved layout
            // gave it.
            var scribeHelpAnchorable = _dockingManager.Layout.Descendents().OfType<LayoutAnchorable>()
                .FirstOrDefault(a => a.ContentId == "scribehelp");
            scribeHelpAnchorable?.Hide(true);

            RebindScribeHelpToggle();

            // Notes anchorable requires dispatcher to be ready
            Dispatcher.BeginInvoke((Action)(() =>
            {
                try
                {
                    // Runs after the restored layout exists, so the fields, the welcome tab and
                    // the Notes setup below all refer to the current layout objects.
                    RebindNamedDockLayoutItems();
                    UpdateWelcomeTabVisibility();

                    // Walk the parent chain explicitly and set the Notes pane's DockHeight.
                    var notesPane = FindParent<LayoutAnchorablePane>(NotesAnchorable);
                    if (notesPane != null)
                    {
                        // The pane holding Notes is given a fixed dock height of 300. If no such
                        // pane is found, its parent chain is logged instead.
                        notesPane.DockHeight = new System.Windows.GridLength(300);
                    }
                    else
                    {
                        LogAnchorableParentChain(NotesAnchorable);
                    }

                    // Notes must be docked, not auto-hidden, and is forced out of auto-hide if
                    // needed.
                    if (NotesAnchorable.IsAutoHidden)
                        NotesAnchorable.ToggleAutoHide();

                    // With no restored layout, Notes starts hidden. A restored layout keeps the
                    // Notes visibility that was saved.
                    if (!layoutRestored)
                        NotesAnchorable.Hide(true);

                    UpdateNotesToggleButton();
                }
                catch (Exception ex)
                {
                    Logger.LogException("DockingManager_OnLoaded", ex);
                }
            }), DispatcherPriority.Loaded);
        }

        /// <summary>
        /// Walks the <see cref="ILayoutContainer.Parent"/> chain from <paramref name="element"/>
        /// and returns the first ancestor assignable to <typeparamref name="T"/>, or null
        /// if none is found.
        /// </summary>
        private T? FindParent<T>(ILayoutElement element) where T : class, ILayoutContainer
        {
            // The search starts at the element's parent, so the element itself is never returned.
            // A null element returns null straight away.
            ILayoutElement? current = element;
            while (current != null)
            {
                var parent = current.Parent;
                if (parent is T match)
                    return match;
                current = parent;
            }

            return null;
        }

        /// <summary>
        /// Each read creates the per-user local application data folder if it is missing, so
        /// callers can write to the returned path directly.
        /// </summary>
        private string DockLayoutFilePath
        {
            get
            {
                var directoryPath = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "SybeMex",
                    "Impression Scribe");

                Directory.CreateDirectory(directoryPath);
                return Path.Combine(directoryPath, DockLayoutFileName);
            }
        }

        /// <summary>
        /// The layout file sits next to the executable at this path, which is used only as a
        /// fallback when reading.
        /// </summary>
        private string LegacyDockLayoutFilePath =>
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DockLayoutFileName);

        /// <summary>
        /// Builds a new serializer on each call and attaches the content-mapping callback, so every
        /// load and save resolves content the same way.
        /// </summary>
        private XmlLayoutSerializer CreateDockLayoutSerializer()
        {
            var serializer = new XmlLayoutSerializer(_dockingManager);
            serializer.LayoutSerializationCallback += OnDockLayoutSerializationCallback;
            return serializer;
        }

        /// <summary>
        /// Called for each layout element being restored. Elements that already carry content are
        /// left alone.
        /// </summary>
        private void OnDockLayoutSerializationCallback(object? sender, LayoutSerializationCallbackEventArgs e)
        {
            if (e.Content != null)
                return;

            var contentId = e.Model.ContentId;
            // Older layouts without a ContentId are matched by title. For example, an anchorable
            // titled "Notes" with an empty ContentId is given "notes", which the switch below
            // binds to _noteTaker.
            if (string.IsNullOrEmpty(contentId) && string.Equals(e.Model.Title, "Notes", StringComparison.OrdinalIgnoreCase))
            {
                contentId = "notes";
                e.Model.ContentId = contentId;
            }
            else if (string.IsNullOrEmpty(contentId) && string.Equals(e.Model.Title, "Getting Started", StringComparison.OrdinalIgnoreCase))
            {
                contentId = "Welcome";
                e.Model.ContentId = contentId;
            }

            // Matching ignores case, so both "lessonTree" and "Welcome" map to their cases. An
            // unknown or missing ID cancels the element, which drops it from the restored layout.
            switch ((contentId ?? string.Empty).ToLowerInvariant())
            {
                case "lessontree":
                    e.Content = MainLessonMap;
                    break;
                case "storyboard":
                    e.Content = MainStoryboardEditor;
                    break;
                case "preview":
                    e.Content = _livePreviewViewer;
                    break;
                case "welcome":
                    e.Content = WelcomeContainer;
                    break;
                case "notes":
                    e.Content = _noteTaker;
                    break;
                case "scribehelp":
                    // When the Scribe help feature is not installed, its saved panel is cancelled
                    // instead of restored.
                    if (!AI.Help.AskScribeConfiguration.IsInstalled)
                    {
                        e.Cancel = true;
                        return;
                    }
                    e.Content = EnsureScribeHelp();
                    break;
                case "smartcontentassistant":
                    e.Content = EnsureSmartContentAssistant();
                    break;
                default:
                    e.Cancel = true;
                    break;
            }
        }

        private bool LoadSavedDockLayout(bool forceReload = false)
        {
            // Loading happens once unless forceReload is set. The flag is set before the file
            // checks, so a missing file still counts as an attempted load.
            if (_dockLayoutLoaded && !forceReload)
                return false;

            _dockLayoutLoaded = true;

            var layoutPath = DockLayoutFilePath;
            // The per-user file takes priority, and the file next to the executable is read only
            // when the per-user one does not exist.
            if (!File.Exists(layoutPath) && File.Exists(LegacyDockLayoutFilePath))
                layoutPath = LegacyDockLayoutFilePath;

            if (!File.Exists(layoutPath))
                return false;

            return LoadDockLayout(layoutPath);
        }

        /// <summary>
        /// Errors from reading the file are logged and reported as false. Errors from parsing and
        /// applying are handled inside ApplyDockLayoutXml.
        /// </summary>
        private bool LoadDockLayout(string layoutPath)
        {
            try
            {
                using (var reader = new StreamReader(layoutPath))
                    return ApplyDockLayoutXml(reader.ReadToEnd());
            }
            catch (Exception ex)
            {
                Logger.LogException("LoadSavedDockLayout", ex);
                return false;
            }
        }

        public string CaptureDockLayoutXml()
        {
            // Rebinding first also takes Notes out of auto-hide, so the captured XML never records
            // Notes as auto-hidden.
            RebindNamedDockLayoutItems();

            using (var writer = new StringWriter())
            {
                CreateDockLayoutSerializer().Serialize(writer);
                return writer.ToString();
            }
        }

        public bool ApplyDockLayoutXml(string layoutXml)
        {
            // Empty or whitespace XML returns false without touching the current layout.
            if (string.IsNullOrWhiteSpace(layoutXml))
                return false;

            try
            {
                using (var reader = new StringReader(layoutXml))
                    CreateDockLayoutSerializer().Deserialize(reader);

                // Deserializing can replace layout elements with new instances, so the named
                // fields are repointed before the method returns true.
                RebindNamedDockLayoutItems();

                return true;
            }
            catch (Exception ex)
            {
                Logger.LogException("ApplyDockLayoutXml", ex);
                return false;
            }
        }

        /// <summary>
        /// The default layout is written to the per-user file right away, so it is also the layout
        /// used at the next startup.
        /// </summary>
        public void RestoreDefaultDockLayoutAndSave()
        {
            RestoreDefaultDockLayout();
            SaveDockLayout();
        }

        public void SaveCurrentDockLayout()
        {
            SaveDockLayout();
        }

        public void CloseBackstage()
        {
            RibbonBackstage.IsOpen = false;
        }

        private void SaveDockLayout()
        {
            SaveDockLayout(DockLayoutFilePath);
        }

        /// <summary>
        /// The StreamWriter overwrites any existing file. Failures are logged and not rethrown, so
        /// callers cannot tell whether the save succeeded.
        /// </summary>
        private void SaveDockLayout(string layoutPath)
        {
            try
            {
                RebindNamedDockLayoutItems();

                var layoutDirectory = Path.GetDirectoryName(layoutPath);
                if (!string.IsNullOrWhiteSpace(layoutDirectory))
                    Directory.CreateDirectory(layoutDirectory);

                using (var writer = new StreamWriter(layoutPath))
                    CreateDockLayoutSerializer().Serialize(writer);
            }
            catch (Exception ex)
            {
                Logger.LogException("SaveDockLayout", ex);
            }
        }

        /// <summary>
        /// Each lookup below replaces a field only when a matching element exists and differs from
        /// the current one. If no match is found, the old reference is kept.
        /// </summary>
        private void RebindNamedDockLayoutItems()
        {
            _layoutRoot = _dockingManager.Layout;

            var restoredLessonMapAnchorable = _dockingManager.Layout.Descendents()
                .OfType<LayoutAnchorable>()
                .FirstOrDefault(a =>
                    string.Equals(a.ContentId, "lessonTree", StringComparison.OrdinalIgnoreCase));
            if (restoredLessonMapAnchorable != null && restoredLessonMapAnchorable != LessonMapAnchorable)
                LessonMapAnchorable = restoredLessonMapAnchorable;

            var restoredPreviewTab = _dockingManager.Layout.Descendents()
                .OfType<LayoutDocument>()
                .FirstOrDefault(d =>
                    string.Equals(d.ContentId, "preview", StringComparison.OrdinalIgnoreCase));
            if (restoredPreviewTab != null && restoredPreviewTab != _previewTab)
                _previewTab = restoredPreviewTab;

            var restoredWelcomeTab = _dockingManager.Layout.Descendents()
                .OfType<LayoutDocument>()
                .FirstOrDefault(d =>
                    string.Equals(d.ContentId, "Welcome", StringComparison.OrdinalIgnoreCase));
            if (restoredWelcomeTab != null && restoredWelcomeTab != WelcomeTab)
                WelcomeTab = restoredWelcomeTab;

            var restoredNotesAnchorable = _dockingManager.Layout.Descendents()
                .OfType<LayoutAnchorable>()
                .FirstOrDefault(a =>
                    string.Equals(a.ContentId, "notes", StringComparison.OrdinalIgnoreCase));
            if (restoredNotesAnchorable != null && restoredNotesAnchorable != NotesAnchorable)
                NotesAnchorable = restoredNotesAnchorable;

            // Repair a Notes anchorable that was serialized in auto-hide state.
            if (NotesAnchorable != null)
            {
                if (NotesAnchorable.IsAutoHidden)
                    NotesAnchorable.ToggleAutoHide();

                // Notes is locked against auto-hide, as well as being taken out of it.
                NotesAnchorable.CanAutoHide = false;
            }

            // Moves the visibility and property subscriptions to whichever Notes instance is now
            // current, then syncs the toggle button with it.
            SubscribeToNotesAnchorable();
            UpdateNotesToggleButton();

            RebindSmartContentAssistantDocument();
            RebindScribeHelpToggle();
        }

        private void UpdateWelcomeTabVisibility()
        {
            // The welcome tab is shown only when the startup setting is on and no lesson is
            // loaded.
            var showWelcomeTab = ImpressionScribe.Properties.Settings.Default.ShowWelcomeOnStartup && StateData.Lesson == null;

            if (!showWelcomeTab)
            {
                if (WelcomeTab != null && WelcomeTab.Parent != null)
                {
                    // CanClose is forced to true first so that Close succeeds even if the tab was
                    // restored as not closable.
                    WelcomeTab.CanClose = true;
                    WelcomeTab.Close();
                }

                return;
            }

            if (WelcomeTab == null || WelcomeTab.Parent == null)
            {
                // A new welcome tab goes into the pane that holds the preview tab, or into the
                // first document pane if the preview tab has no pane.
                var documentPane = this.FindParent<LayoutDocumentPane>(_previewTab) ??
                                   _dockingManager.Layout.Descendents().OfType<LayoutDocumentPane>().FirstOrDefault();

                if (documentPane == null)
                    return;

                // WelcomeContainer is detached from the old tab because a WPF element can belong
                // to only one parent at a time.
                if (WelcomeTab != null && WelcomeTab.Content == WelcomeContainer)
                    WelcomeTab.Content = null;

                WelcomeTab = new LayoutDocument
                {
                    ContentId = "Welcome",
                    Title = "Getting Started",
                    Content = WelcomeContainer,
                    CanClose = true
                };
                // Inserting at index 0 places the welcome tab first among the pane's documents.
                documentPane.Children.Insert(0, WelcomeTab);
            }

            WelcomeTab.IsSelected = true;
            WelcomeTab.IsActive = true;
        }

        /// <summary>
        /// Returns early when already subscribed to the current Notes instance, which prevents
        /// duplicate handlers. Otherwise it unsubscribes from the previous instance before
        /// subscribing to the new one.
        /// </summary>
        private void SubscribeToNotesAnchorable()
        {
            if (_notesAnchorableEventSource == NotesAnchorable)
                return;

            if (_notesAnchorableEventSource != null)
            {
                _notesAnchorableEventSource.IsVisibleChanged -= OnNotesAnchorableIsVisibleChanged;
                _notesAnchorableEventSource.PropertyChanged -= OnNotesAnchorablePropertyChanged;
            }

            _notesAnchorableEventSource = NotesAnchorable;

            if (_notesAnchorableEventSource != null)
            {
                _notesAnchorableEventSource.IsVisibleChanged += OnNotesAnchorableIsVisibleChanged;
                _notesAnchorableEventSource.PropertyChanged += OnNotesAnchorablePropertyChanged;
            }
        }
        #endregion
    }
}
