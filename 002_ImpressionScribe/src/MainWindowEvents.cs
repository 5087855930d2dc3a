/*
 * Manages the docked "Ask Scribe" help pane of the main window and carries out the navigation
 * actions that pane requests. The ribbon toggle stays in step with the pane's visibility through
 * one PropertyChanged subscription, which RebindScribeHelpToggle moves whenever a different pane
 * instance is found in the layout. Actions arrive through the help panel's NavigateAsync delegate
 * and are moved onto the UI thread. Each is checked against the project and lesson it was issued
 * for, then sent to a backstage tab, an editor pane, the lesson opener or the storyboard
 * selection. Every path returns a success or failure result with a user-facing message; only
 * cancellation surfaces as an exception.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Shapes;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Xml.Linq;
using System.Xml.Serialization;
using System.Web;
using System.Text.RegularExpressions;
using System.Windows.Threading;


using ICSharpCode.AvalonEdit;

using Microsoft.Win32;

using Newtonsoft.Json;
using OpenAI;
using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;
using Xceed.Wpf.Toolkit;

using Fluent;
using FontAwesome.WPF;
using ImpressionScribe.AI.Help;
using ImpressionScribe.AI.OpenAI;
using ImpressionScribe.Dialogs;
using ImpressionScribe.UserControls;

using Impression;
using Impression.DB;
using Impression.Editors;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using Impression.References;

using Path = System.IO.Path;
using Window = Fluent.RibbonWindow;

namespace ImpressionScribe
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow: Fluent.RibbonWindow, INotifyPropertyChanged
    {
        /// <summary>
        /// Created lazily by EnsureScribeHelp and kept for the window's lifetime; its pending
        /// request is cancelled when the window closes.
        /// </summary>
        private ScribeHelpPanel _scribeHelpPanel;
        /// <summary>
        /// The pane whose PropertyChanged event is currently subscribed; RebindScribeHelpToggle
        /// unhooks the previous pane before storing a new one, so at most one subscription exists.
        /// </summary>
        private LayoutAnchorable _scribeHelpAnchorable;
        private DispatcherTimer _writeLockTimer;
        private bool _writeLockCheckRunning;
        private TaskCompletionSource<bool> _writeLockCheckCompletion;
        private bool _autosaveLockCheckRunning;
        private bool _writeLockWatchClosed;
        private int _writeLockGeneration;
        private bool _writeLockLossReported;
        private bool _writeLockConnectionUnavailable;
        private const string ConnectionNotice = "DATABASE CONNECTION UNAVAILABLE OR NOT RESPONDING. Contact IT to check the database server and network. Keep Scribe open; your lesson remains in memory. Saving is unavailable until the connection and write lock can be verified. Use File > Dump Lesson XML to preserve a separate copy of your work.";

        #region OBJECTS

        protected Impression.Persistence.Storyboard _currentStoryboard;
        protected Impression.Components.ReferenceManager _referenceManager;
        protected ImpressionScribe.Dialogs.CanvasEditorDialog _canvasEditorDialog;
        bool _canvasRefreshPending = false;
        protected ImpressionScribe.Dialogs.LessonProperties _lessonPropertiesDialog;
        protected ReportGeneratorModes _ReportGeneratorMode;

        protected ImpressionScribe.AI.OpenAI.SmartContentAssistant _smartContentAssistant;

        private ImpressionScribe.Dialogs.StoyboardDataQuickView _storyboardDataQuickView;
        private ImpressionScribe.Dialogs.TemplateEditor _templateEditor;
        private ImpressionScribe.Dialogs.StoryboardLayoutEditor _storyboardLayoutEditor;
        private ImpressionScribe.Dialogs.CommonStoryboardLayoutEditor _commonLayoutEditorDialog;
        private ImpressionScribe.Dialogs.LessonLayoutEditor _lessonLayoutEditorDialog;

        // Tools from server
        private Impression.Connect.ConnectApp _helpConnectApp;

        #endregion
        #region HANDLERS
        private const string DockLayoutFileName = "AvalonDock.config";
        private bool _dockLayoutLoaded;
        LayoutAnchorable _notesAnchorableEventSource = null;
        #endregion

        private ContentDatabase _superuserDatabase;
        private bool _isSuperuser = false;
        private int _superuserRefreshGeneration;
        private ImpressionScribe.Dialogs.RecoverPurgeStoryboardsDialog _recoverPurgeDialog;
        private const string SmartContentAssistantContentId = "smartContentAssistant";
        private LayoutDocument _smartContentAssistantDocument;
        public const uint WM_CUSTOM_MESSAGE = 1025u;
        private bool _preparingMdbProject;

        /// <summary>
        /// Looks up the "scribehelp" pane afresh on each call, so a different anchorable instance
        /// now in the layout gets resubscribed. When Ask Scribe is not installed, the toggle is
        /// hidden and disabled, the handler is detached, any pending request is cancelled and the
        /// pane is hidden.
        /// </summary>
        private void RebindScribeHelpToggle()
        {
            var help = _dockingManager.Layout.Descendents().OfType<Xceed.Wpf.AvalonDock.Layout.LayoutAnchorable>().FirstOrDefault(a => a.ContentId == "scribehelp");
            bool configured = AskScribeConfiguration.IsInstalled;
            AskScribeToggle.Visibility = configured ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
            AskScribeToggle.IsEnabled = configured;
            if (!configured)
            {
                if (_scribeHelpAnchorable != null)
                {
                    _scribeHelpAnchorable.PropertyChanged -= OnScribeHelpVisibilityChanged;
                }
                _scribeHelpAnchorable = null;
                _scribeHelpPanel?.CancelPendingRequest();
                help?.Hide();
                // SetCurrentValue forces the toggle unchecked without replacing any binding or
                // style value on IsChecked, which a plain assignment would do.
                AskScribeToggle.SetCurrentValue(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, false);
                return;
            }
            if (help != null) help.Title = "Ask Scribe";
            // Subscriptions are swapped only when the found pane differs from the stored one, so
            // repeated calls never add duplicate handlers.
            if (!ReferenceEquals(help, _scribeHelpAnchorable))
            {
                if (_scribeHelpAnchorable != null) _scribeHelpAnchorable.PropertyChanged -= OnScribeHelpVisibilityChanged;
                _scribeHelpAnchorable = help;
                if (help != null) help.PropertyChanged += OnScribeHelpVisibilityChanged;
            }
            UpdateScribeHelpToggle();
        }
        private void OnScribeHelpVisibilityChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only visibility-related property changes refresh the toggle; title or activation
            // changes are ignored.
            if (e.PropertyName == nameof(LayoutAnchorable.IsVisible) || e.PropertyName == nameof(LayoutAnchorable.IsHidden) || e.PropertyName == nameof(LayoutAnchorable.IsAutoHidden)) UpdateScribeHelpToggle();
        }
        private void UpdateScribeHelpToggle()
        {
            // Checked only when the pane exists, is visible and is not collapsed to auto-hide, so
            // an auto-hidden pane shows as off.
            AskScribeToggle?.SetCurrentValue(System.Windows.Controls.Primitives.ToggleButton.IsCheckedProperty, _scribeHelpAnchorable != null && _scribeHelpAnchorable.IsVisible && !_scribeHelpAnchorable.IsAutoHidden);
        }
        /// <summary>
        /// Returns null when Ask Scribe is not installed. Otherwise it builds the panel once,
        /// routes its navigation requests to ExecuteScribeActionAsync, and cancels any in-flight
        /// request when the window closes.
        /// </summary>
        private ScribeHelpPanel EnsureScribeHelp()
        {
            if (!AskScribeConfiguration.IsInstalled) return null;
            if (_scribeHelpPanel == null)
            {
                _scribeHelpPanel = new ScribeHelpPanel { NavigateAsync = ExecuteScribeActionAsync };
                // Registered inside the null check, so the Closed handler is added only once
                // however often this is called.
                Closed += (sender, args) => _scribeHelpPanel.CancelPendingRequest();
            }
            return _scribeHelpPanel;
        }
        /// <summary>
        /// Toggle click handler: the toggle's new IsChecked value decides between hiding and
        /// showing. Showing creates the anchorable if the layout has none, unhides it, brings it
        /// out of auto-hide, docks it on the right, activates it and focuses the question box.
        /// </summary>
        private void OnAskScribe(object sender, System.Windows.RoutedEventArgs e)
        {
            if (!AskScribeConfiguration.IsInstalled) { RebindScribeHelpToggle(); return; }
            var layout = _dockingManager.Layout;
            var help = layout.Descendents().OfType<Xceed.Wpf.AvalonDock.Layout.LayoutAnchorable>().FirstOrDefault(a => a.ContentId == "scribehelp");
            if (AskScribeToggle.IsChecked != true)
            {
                help?.Hide();
                RebindScribeHelpToggle();
                return;
            }
            // EnsureScribeHelp is not null here because installation was checked on entry; the 380
            // auto-hide width matches the docked width used in DockScribeHelpOnRight.
            help = help ?? new Xceed.Wpf.AvalonDock.Layout.LayoutAnchorable
            {
                ContentId = "scribehelp", Title = "Ask Scribe", Content = EnsureScribeHelp(), CanClose = false, CanHide = true, CanAutoHide = true, AutoHideWidth = 380, FloatingWidth = 400, FloatingHeight = 850
            };
            if (help.IsHidden) help.Show();
            if (help.IsAutoHidden) help.ToggleAutoHide();
            // Also inserts a newly created pane into the layout, because the docking step adds the
            // pane to the root panel.
            MainWindow.DockScribeHelpOnRight(layout, help);
            help.IsActive = true;
            RebindScribeHelpToggle();
            EnsureScribeHelp().FocusQuestion();
        }
        /// <summary>
        /// Puts the pane alone in its own anchorable pane as the last child of a horizontal root
        /// panel, which places it at the right edge. If it is already docked that way (not
        /// floating, in a pane that is the root's last child and holds only it), the layout is left
        /// untouched.
        /// </summary>
        internal static void DockScribeHelpOnRight(Xceed.Wpf.AvalonDock.Layout.LayoutRoot layout, Xceed.Wpf.AvalonDock.Layout.LayoutAnchorable pane)
        {
            var current = pane.Parent as Xceed.Wpf.AvalonDock.Layout.LayoutAnchorablePane;
            Xceed.Wpf.AvalonDock.Layout.LayoutPanel root = layout.RootPanel;
            if (!pane.IsFloating && root.Orientation == System.Windows.Controls.Orientation.Horizontal && current != null && current.Parent == root && root.Children.LastOrDefault() == current && current.Children.Count == 1) return;
            // A pane with no anchorable-pane parent, such as a newly created one, has nothing to
            // detach from.
            current?.Children.Remove(pane);
            // A vertical root is wrapped in a new horizontal panel, so the help pane sits beside
            // all existing content instead of below it.
            if (root.Orientation != Orientation.Horizontal)
            {
                Xceed.Wpf.AvalonDock.Layout.LayoutPanel horizontal = new Xceed.Wpf.AvalonDock.Layout.LayoutPanel() { Orientation = System.Windows.Controls.Orientation.Horizontal };
                layout.RootPanel = horizontal;
                horizontal.Children.Add(root);
                root = horizontal;
            }
            Xceed.Wpf.AvalonDock.Layout.LayoutAnchorablePane target = new Xceed.Wpf.AvalonDock.Layout.LayoutAnchorablePane { DockWidth = new System.Windows.GridLength(380), DockMinWidth = 300 };
            target.Children.Add(pane);
            root.Children.Add(target);
            // Lets the layout drop containers left empty by removing the pane from its old parent.
            layout.CollectGarbage();
        }
        /// <summary>
        /// Calls from other threads are re-posted to the dispatcher. InvokeAsync there returns a
        /// task wrapping this method's task, so it is awaited twice to get the inner result.
        /// </summary>
        private async Task<ScribeActionResult> ExecuteScribeActionAsync(ScribeActionRequest action, object expectedDatabase, object expectedLesson, CancellationToken token)
        {
            if (!Dispatcher.CheckAccess()) return await await Dispatcher.InvokeAsync(() => ExecuteScribeActionAsync(action, expectedDatabase, expectedLesson, token));
            token.ThrowIfCancellationRequested();
            // expectedDatabase is the project that was current when the request was made; a
            // reference mismatch means the user switched projects and the action would land in the
            // wrong one.
            if (!ReferenceEquals(expectedDatabase, StateData.Database))
                return ScribeActionResult.Failure("The project changed. Ask again for the current project.");
            if (action == null)
                return ScribeActionResult.Failure("No navigation action was supplied.");
            switch (action.Tool)
            {
                case "navigate_backstage":
                    return await NavigateBackstageAsync(action.Target, token);
                case "open_editor":
                    if (StateData.Lesson == null)
                        return ScribeActionResult.Failure("Open a lesson first.");
                    if (!ReferenceEquals(expectedLesson, StateData.Lesson))
                        return ScribeActionResult.Failure("The lesson changed. Ask again for the current lesson.");
                    token.ThrowIfCancellationRequested();
                    // The backstage is closed first so the editor that opens is not covered by it.
                    RibbonBackstage.IsOpen = false;
                    switch (action.Target)
                    {
                        case "canvas":
                            if (!btnCanvasEditor.IsEnabled) return ScribeActionResult.Failure("The Canvas Editor is unavailable in the current context.");
                            OnCanvasEditorButtonClick(btnCanvasEditor, new RoutedEventArgs());
                            // Success is judged by whether the dialog is visible after the click
                            // handler has run, not by the handler having been called.
                            return _canvasEditorDialog?.IsVisible == true ? ScribeActionResult.Success("Opened the Canvas Editor.") : ScribeActionResult.Failure("The Canvas Editor did not open.");
                        case "storyboard":
                            if (StateData.Storyboard == null)
                                return ScribeActionResult.Failure("Select a storyboard first.");
                            return ActivateScribePane("storyboard", "Storyboard Editor");
                        case "lesson_map":
                            return ActivateScribePane("lessonTree", "Lesson Map");
                        default:
                            return ScribeActionResult.Failure("That editor is not available through Ask Scribe.");
                    }
                case "open_project_settings":
                    if (StateData.Database == null) return ScribeActionResult.Failure("Open a project first.");
                    // Requires both the administrator flag and the enabled ribbon button, so Ask
                    // Scribe cannot reach settings the ribbon itself disables.
                    if (!IsAdministrator || !btnEditSettings.IsEnabled) return ScribeActionResult.Failure("Project Settings requires project administrator access.");
                    return await OpenScribeProjectSettingsAsync(action.Target, expectedDatabase, token);
                case "open_course_editor":
                    if (StateData.Database == null) return ScribeActionResult.Failure("Open a project before starting a new lesson or opening the Course Editor.");
                    if (!IsAdministrator || !btnCourseEditor.IsEnabled) return ScribeActionResult.Failure("New Lesson and Course Editor require project administrator access.");
                    if (action.Target != "new_lesson" && action.Target != "course_editor") return ScribeActionResult.Failure("That Course Editor workflow is unavailable.");
                    return await OpenScribeCourseEditorAsync(action.Target == "new_lesson", expectedDatabase, token);
                case "select_lesson":
                    if (StateData.Database == null)
                        return ScribeActionResult.Failure("Open a project first.");
                    var database = StateData.Database;
                    // Descriptions are loaded on a thread-pool thread to keep the UI responsive,
                    // and only standard lessons become candidates. The token only stops the work
                    // before it starts; results of a query that is already running are discarded
                    // by the check below.
                    var candidates = await System.Threading.Tasks.Task.Run(() => database.Lessons.GetDescriptions(false).Where(d => d.LessonType == LessonTypes.Standard).Select(d => new NavigationCandidate { Id = d.LessonID, Title = d.Title, Identifier = d.Identifier }).ToList(), token);
                    token.ThrowIfCancellationRequested();
                    // After the await the user may have changed project or lesson, so both are
                    // compared by reference again.
                    if (!ReferenceEquals(database, StateData.Database) || !ReferenceEquals(expectedLesson, StateData.Lesson))
                        return ScribeActionResult.Failure("The project or lesson changed. Ask again.");
                    var lessonMatches = NavigationSelection.Match(candidates, action.Name);
                    // Zero or several matches are never resolved by guessing; Explain builds the
                    // failure result for that case.
                    if (lessonMatches.Count != 1) return NavigationSelection.Explain(lessonMatches, "lesson", action.Name);
                    var lesson = lessonMatches[0];
                    // Reopening is skipped unless a read-only open is asked for while the lesson
                    // is editable. For example, ReadOnly true with an editable lesson reopens it
                    // read-only, while ReadOnly false always reuses the lesson already open.
                    if (StateData.Lesson?.LessonID == lesson.Id && (!action.ReadOnly || !StateData.LessonIsEditable))
                    {
                        RibbonBackstage.IsOpen = false;
                        ActivateScribePane("lessonTree", "Lesson Map");
                        return ScribeActionResult.Success($"Lesson '{lesson.Title}' is already open{(StateData.LessonIsEditable ? "." : " read-only.")}");
                    }
                    token.ThrowIfCancellationRequested();
                    // Passing null rather than false leaves the access mode to OpenLessonById's
                    // normal choice. Success also requires the current lesson afterwards to be the
                    // requested one, since the open can be cancelled or blocked.
                    if (!LessonSelectorUserControl.OpenLessonById(lesson.Id, action.ReadOnly ? true : (bool?)null) || StateData.Lesson?.LessonID != lesson.Id)
                        return ScribeActionResult.Failure("The lesson was not opened. Its normal save/access workflow may have been cancelled or blocked.");
                    RibbonBackstage.IsOpen = false;
                    ActivateScribePane("lessonTree", "Lesson Map");
                    return ScribeActionResult.Success($"Opened lesson '{StateData.Lesson.Title}'{(StateData.LessonIsEditable ? "." : " read-only.")}");
                case "select_storyboard":
                    if (StateData.Lesson == null)
                        return ScribeActionResult.Failure("Open a lesson first. Storyboard navigation searches the current lesson.");
                    if (!ReferenceEquals(expectedLesson, StateData.Lesson))
                        return ScribeActionResult.Failure("The lesson changed. Ask again for the current lesson.");
                    // Storyboards are matched from the lesson already in memory, so no background
                    // load or second identity check is needed.
                    var storyboardMatches = NavigationSelection.Match(StateData.Lesson.Storyboards.Cast<Impression.Persistence.Storyboard>().Select(sb => new NavigationCandidate { Id = sb.SBID, Title = sb.Title, Identifier = sb.Identifier }), action.Name);
                    if (storyboardMatches.Count != 1) return NavigationSelection.Explain(storyboardMatches, "storyboard", action.Name);
                    token.ThrowIfCancellationRequested();
                    // Looked up by the matched SBID, which is the key the candidate carries.
                    StateData.Storyboard = StateData.Lesson.Storyboards[storyboardMatches[0].Id];
                    RibbonBackstage.IsOpen = false;
                    var storyboardResult = ActivateScribePane("storyboard", "Storyboard Editor");
                    // A pane failure is returned as it is, so the user sees why the editor did not
                    // appear.
                    return storyboardResult.Succeeded ? ScribeActionResult.Success($"Selected storyboard '{StateData.Storyboard.Title}'.") : storyboardResult;
                default:
                    return ScribeActionResult.Failure("That action is not available through Ask Scribe.");
            }
        }
        /// <summary>
        /// Each target runs the same click handler the welcome screen uses. The tab is then
        /// selected at Background priority, after the work the handler queued at higher priority.
        /// Success requires the backstage to be open and the tab selected afterwards.
        /// </summary>
        private async Task<ScribeActionResult> NavigateBackstageAsync(string target, CancellationToken token)
        {
            BackstageTabItem tab; string title;
            switch (target)
            {
                case "new_project": tab = _newProjectItem; title = "New Project"; OnWelcomeNewClick(this, new RoutedEventArgs()); break;
                case "open_project": tab = _openProjectItem; title = "Open Project"; OnWelcomeOpenClick(this, new RoutedEventArgs()); break;
                case "recent": tab = _openRecentList; title = "Recent"; OnWelcomeRecentClick(this, new RoutedEventArgs()); break;
                case "open_lesson":
                    if (StateData.Database == null || !_openLessonTabItem.IsEnabled) return ScribeActionResult.Failure("Open a project before choosing a lesson.");
                    tab = _openLessonTabItem; title = "Open Lesson"; OnWelcomeOpenLessonClick(this, new RoutedEventArgs()); break;
                // Workspace has no dedicated handler; opening the backstage is enough before the
                // tab is selected.
                case "workspace": tab = _workspaceItem; title = "Workspace"; RibbonBackstage.IsOpen = true; break;
                default: return ScribeActionResult.Failure("That backstage destination is not available through Ask Scribe.");
            }
            // Skips the selection if the request was cancelled while it waited in the queue.
            await Dispatcher.InvokeAsync(() => { if (!token.IsCancellationRequested) tab.IsSelected = true; }, System.Windows.Threading.DispatcherPriority.Background);
            token.ThrowIfCancellationRequested();
            return RibbonBackstage.IsOpen && tab.IsSelected ? ScribeActionResult.Success($"Opened File > {title}.") : ScribeActionResult.Failure("The requested backstage page did not open.");
        }
        /// <summary>
        /// Finds the pane by ContentId, shows it, brings it out of auto-hide and activates it. A
        /// pane missing from the layout cannot be recreated here, so the message asks the user to
        /// restore the layout.
        /// </summary>
        private ScribeActionResult ActivateScribePane(string contentId, string title)
        {
            var pane = _dockingManager.Layout.Descendents().OfType<LayoutAnchorable>().FirstOrDefault(p => p.ContentId == contentId);
            if (pane == null) return ScribeActionResult.Failure($"The {title} pane is unavailable. Restore the workspace layout and try again.");
            if (pane.IsHidden) pane.Show();
            if (pane.IsAutoHidden) pane.ToggleAutoHide();
            pane.IsActive = true;
            // Visibility is read only after all the steps above, so a pane that stays hidden
            // reports failure instead of success.
            if (!pane.IsVisible) return ScribeActionResult.Failure($"The {title} pane did not become visible.");
            return ScribeActionResult.Success($"Opened the {title}.");
        }


    }
}
