/*
 * Main ribbon window that binds its own properties for the UI, wires application-wide state and
 * server events at startup, and reacts to the outcome of opening a project database. While an
 * editable lesson is open, a 10-second timer and window activation both probe whether this session
 * still holds the lesson's write lock, and the result drives a banner and a one-time warning. A
 * generation counter, captured before each await and compared after it, makes stale probe results
 * harmless when the lesson, database or window changes mid-check. Two assistant-facing methods
 * marshal "open Project Settings" and "open Course Editor" requests onto the dispatcher and report
 * success or failure through a task.
 */
using Fluent;
using FontAwesome.WPF;
using Impression.Components;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using ImpressionScribe;
using ImpressionScribe.Behaviors;
using ImpressionScribe.Dialogs;
using ImpressionScribe.UserControls;
using Microsoft.Win32;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Threading;
using System.Xml.Linq;
using Xceed.Wpf.AvalonDock.Layout;
using cytaRio;
using ImpressionScribe.AI.Help;
using ImpressionScribe.Dialogs;

namespace ImpressionScribe
{
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : RibbonWindow, INotifyPropertyChanged
    {
        /// <summary>
        /// True when the last write-lock probe for the current lesson timed out or gave no answer.
        /// It is cleared when the lesson or database changes, when no editable lesson is open, and
        /// when a probe returns either answer.
        /// </summary>
        internal bool CurrentLessonDatabaseUnavailable
        {
            get { return _writeLockConnectionUnavailable; }
        }

        /// <summary>
        /// Banner text for the write-lock state, where an empty string means no banner. It is only
        /// changed through SetWriteLockNotice so both bound properties update together.
        /// </summary>
        public string WriteLockNotice
        {
            get { return _writeLockNotice; }
        }

        /// <summary>
        /// Derived from the notice text and has no notification of its own; SetWriteLockNotice
        /// raises it alongside WriteLockNotice.
        /// </summary>
        public bool HasWriteLockNotice
        {
            get { return !string.IsNullOrEmpty(_writeLockNotice); }
        }

        /// <summary>
        /// Raises both names so a visibility binding on HasWriteLockNotice stays in step with the
        /// text binding.
        /// </summary>
        private void SetWriteLockNotice(string text)
        {
            _writeLockNotice = text;
            NotifyPropertyChanged(nameof(WriteLockNotice));
            NotifyPropertyChanged(nameof(HasWriteLockNotice));
        }

        /// <summary>
        /// Must run once, because each call adds another set of handlers. The timer drives periodic
        /// checks, lesson and database changes reset state, and Closed tears everything down.
        /// </summary>
        private void InitializeWriteLockWatch()
        {
            _writeLockTimer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(10) };
            _writeLockTimer.Tick += OnWriteLockWatchTick;
            StateData.LessonLoaded += OnWriteLockWatchContextChanged;
            StateData.DatabaseChanged += OnWriteLockWatchContextChanged;
            // Reuses the tick handler so returning to the window checks at once instead of waiting
            // up to 10 seconds for the timer.
            Activated += OnWriteLockWatchTick;
            Closed += OnWriteLockWatchClosed;
            _writeLockTimer.Start();
        }

        private async void OnWriteLockWatchTick(object sender, EventArgs e)
        {
            await CheckLessonWriteLockAsync();
        }

        /// <summary>
        /// Bumping the generation makes any check already awaiting a probe discard its result.
        /// Clearing the reported flag lets the warning dialog appear again for the newly loaded
        /// lesson or database.
        /// </summary>
        private void OnWriteLockWatchContextChanged(object sender, EventArgs e)
        {
            _writeLockConnectionUnavailable = false;
            _writeLockGeneration++;
            _writeLockLossReported = false;
            SetWriteLockNotice(string.Empty);
        }

        /// <summary>
        /// The closed flag and generation bump stop an in-flight probe's continuation from touching
        /// the window. Every handler added in InitializeWriteLockWatch is removed, including this
        /// one, so the StateData events no longer reference the closed window.
        /// </summary>
        private void OnWriteLockWatchClosed(object sender, EventArgs e)
        {
            _writeLockWatchClosed = true;
            _writeLockGeneration++;
            _writeLockTimer.Stop();
            _writeLockTimer.Tick -= OnWriteLockWatchTick;
            StateData.LessonLoaded -= OnWriteLockWatchContextChanged;
            StateData.DatabaseChanged -= OnWriteLockWatchContextChanged;
            Activated -= OnWriteLockWatchTick;
            Closed -= OnWriteLockWatchClosed;
        }

        /// <summary>
        /// The banner is refreshed on every call, but the modal warning appears once until a
        /// context change or a confirmed lock clears the flag. The flag is set before
        /// MessageBox.Show because the modal box keeps pumping dispatcher messages, and a timer
        /// tick during it would otherwise open a second box.
        /// </summary>
        private void ShowRevokedLessonNotice(string title)
        {
            SetWriteLockNotice(
                "WRITE LOCK REMOVED: " + title + ". This copy is read-only and cannot be saved. " +
                "Use File > Dump Lesson XML to preserve your work, then reopen the lesson to load the latest version.");
            if (_writeLockLossReported)
                return;
            _writeLockLossReported = true;
            MessageBox.Show(this,
                "Your write lock for '" + title + "' was removed. This open copy can no longer be edited or saved, " +
                "even if a new lock is acquired.\n\n" +
                "Your changes remain in memory. Use File > Dump Lesson XML to keep a separate copy before closing " +
                "or reopening. Reopen the lesson to load the latest database version.",
                "Lesson Write Lock Removed",
                MessageBoxButton.OK,
                MessageBoxImage.Warning);
        }

        /// <summary>
        /// One write-lock check for the current lesson. It skips while the window is disabled (as
        /// during startup loading), while another check is running, or after close. Lesson,
        /// database, id and generation are captured before awaiting so the outcome can be checked
        /// against the state when the probe finishes.
        /// </summary>
        private async Task CheckLessonWriteLockAsync()
        {
            if (!IsEnabled || _writeLockCheckRunning || _writeLockWatchClosed)
                return;

            var db = StateData.Database;
            var lesson = StateData.Lesson;
            // Once StateData records the lock as lost, no probe is made; the revoked notice is
            // re-shown, matching the message that this copy stays read-only even if a new lock is
            // acquired.
            if (lesson != null && StateData.LessonWriteLockLost)
            {
                ShowRevokedLessonNotice(lesson.Title);
                return;
            }

            // No database, no lesson, or a read-only lesson means there is no lock to guard, so
            // any connection flag and banner are cleared.
            if (db == null || lesson == null || !StateData.LessonIsEditable)
            {
                _writeLockConnectionUnavailable = false;
                SetWriteLockNotice(string.Empty);
                return;
            }

            var id = lesson.LessonID;
            var generation = _writeLockGeneration;
            _writeLockCheckRunning = true;
            // Stored in a field and completed in the finally block on every path, including the
            // early return after the awaits, so anything awaiting the field's task is released.
            var completion = _writeLockCheckCompletion = new TaskCompletionSource<bool>();
            try
            {
                bool? hasLock = null;
                try
                {
                    // Goes through the replaceable WriteLockProbe delegate, which defaults to
                    // StateData.ProbeOriginalWriteLockAsync.
                    var probe = WriteLockProbe(db, id);
                    // Races the probe against WriteLockNoticeDelay. With the default 2 seconds and
                    // a probe taking 5, the connection notice appears at 2 seconds, provided
                    // nothing changed meanwhile, and the real answer replaces it at 5.
                    var completed = await Task.WhenAny(probe, Task.Delay(WriteLockNoticeDelay));
                    if (completed != probe && IsEnabled && !_writeLockWatchClosed && generation == _writeLockGeneration &&
                        ReferenceEquals(db, StateData.Database) && ReferenceEquals(lesson, StateData.Lesson))
                    {
                        _writeLockConnectionUnavailable = true;
                        SetWriteLockNotice(ConnectionNotice);
                    }
                    // The probe is still awaited after a timeout. If it throws, the empty catch
                    // leaves hasLock null, which is handled the same way as an unreachable
                    // database.
                    hasLock = await probe;
                }
                catch (Exception) { }

                // Re-validates after the awaits. Here the lesson is matched by LessonID rather
                // than by reference, so a reloaded lesson object with the same id still accepts
                // the result.
                if (!IsEnabled || _writeLockWatchClosed || generation != _writeLockGeneration ||
                    !ReferenceEquals(db, StateData.Database) || StateData.Lesson?.LessonID != id || !StateData.LessonIsEditable)
                    return;

                // No answer: flag the connection as unavailable, but keep a revoked-lock banner
                // that is already showing instead of replacing it with the connection notice.
                if (!hasLock.HasValue)
                {
                    _writeLockConnectionUnavailable = true;
                    if (!_writeLockLossReported)
                        SetWriteLockNotice(ConnectionNotice);
                }
                else if (hasLock.Value)
                {
                    // Lock confirmed: clearing the reported flag means a later loss shows the
                    // warning dialog again.
                    _writeLockConnectionUnavailable = false;
                    _writeLockLossReported = false;
                    SetWriteLockNotice(string.Empty);
                }
                else
                {
                    // Definite loss: StateData's write access is invalidated before the notice is
                    // shown.
                    _writeLockConnectionUnavailable = false;
                    StateData.InvalidateLessonWriteAccess();
                    ShowRevokedLessonNotice(lesson.Title);
                }
            }
            finally
            {
                // Reset even on the early return, otherwise every later tick would be skipped by
                // the running guard.
                _writeLockCheckRunning = false;
                completion.TrySetResult(true);
            }
        }

        private string _writeLockNotice = string.Empty;
        /// <summary>
        /// Internal and assignable; takes the database and lesson id and resolves to whether this
        /// session holds the lesson's write lock.
        /// </summary>
        internal Func<ContentDatabase, string, Task<bool>> WriteLockProbe = StateData.ProbeOriginalWriteLockAsync;
        /// <summary>
        /// How long a probe may run before the connection notice is shown while still waiting for
        /// its answer.
        /// </summary>
        internal TimeSpan WriteLockNoticeDelay = TimeSpan.FromSeconds(2);
        protected List<StoryboardType> _storyboardsList = new List<StoryboardType>();
        protected string _lessonStatus = string.Empty;
        protected string _customDictionaryPath = string.Empty;
        /// <summary>
        /// Shared debouncer; OnProjectPropsChanged uses it with a 100 ms window.
        /// </summary>
        protected DebounceDispatcher _debounceTimer = new DebounceDispatcher();
        private readonly DebounceDispatcher _propertyFocusDebouncer = new DebounceDispatcher();
        private readonly ImpressionScribe.Dialogs.HelpWindowThreadHost _helpWindowHost =
            new ImpressionScribe.Dialogs.HelpWindowThreadHost();

        /// <summary>Change-log entries awaiting a single batched SignalR notification during
        /// shutdown. Keyed by lesson id; inner list is in enqueue order (preserves per-path order).</summary>
        private readonly Dictionary<string, List<LessonChangeLogEntry>> _pendingChangeLogs =
            new Dictionary<string, List<LessonChangeLogEntry>>();

        /// <summary>
        /// InitializeComponent must run before the named controls are touched. DataContext is this
        /// window so XAML binds to the properties below, and Initialize runs last to subscribe
        /// events once the controls exist.
        /// </summary>
        public MainWindow()
        {
            InitializeComponent();
            // Without the assistant configuration installed, the toggle is both hidden and
            // disabled.
            AskScribeToggle.Visibility = AskScribeConfiguration.IsInstalled ? Visibility.Visible : Visibility.Collapsed;
            AskScribeToggle.IsEnabled = AskScribeConfiguration.IsInstalled;
            DataContext = this;
            UseRoundedDocumentTabs();
            // Routes help requests from HelpProvider to this window's OpenHelpWindow.
            HelpProvider.SetHelpOpener(OpenHelpWindow);
            // F1 anywhere in the window opens this topic. Set here, not in MainWindow.xaml: XAML
            // can't name HelpProvider, which is in no namespace.
            HelpProvider.SetHelpTopic(this, "ui-overview");
            Initialize();
        }

        /// <summary>
        /// Runs the request on the UI thread at Background priority and returns a task that reports
        /// the outcome. RunContinuationsAsynchronously keeps the caller's continuation from running
        /// inline inside TrySetResult on the dispatcher. It may be cancelled before dispatch, in
        /// which case the task is cancelled.
        /// </summary>
        private Task<ScribeActionResult> OpenScribeProjectSettingsAsync(
            string section,
            object expectedDatabase,
            System.Threading.CancellationToken token)
        {
            var opened = new System.Threading.Tasks.TaskCompletionSource<ScribeActionResult>(
                System.Threading.Tasks.TaskCreationOptions.RunContinuationsAsynchronously);
            Dispatcher.BeginInvoke((Action)(() =>
            {
                if (token.IsCancellationRequested)
                {
                    opened.TrySetCanceled();
                    return;
                }
                // State can change between the request and its dispatch. The database must still
                // be the instance the request was made against, the user must still be an
                // administrator, and the settings button must still be enabled.
                if (!ReferenceEquals(expectedDatabase, StateData.Database) || !IsAdministrator ||
                    !btnEditSettings.IsEnabled)
                {
                    opened.TrySetResult(ScribeActionResult.Failure(
                        "The project or permissions changed. Ask again."));
                    return;
                }
                try
                {
                    RibbonBackstage.IsOpen = false;
                    // Only the first TrySetResult wins. Success is reported only if
                    // ShowProjectSettings invokes its callback before returning; otherwise the
                    // following Failure result is what the caller sees.
                    ShowProjectSettings(section, () => opened.TrySetResult(ScribeActionResult.Success(
                        "Opened Project Settings: " + SettingsSectionTitle(section) + ".")));
                    opened.TrySetResult(ScribeActionResult.Failure("Project Settings did not open."));
                }
                catch (Exception ex)
                {
                    opened.TrySetResult(ScribeActionResult.Failure(
                        "Project Settings could not open: " + ex.Message));
                }
            }), DispatcherPriority.Background);
            return opened.Task;
        }

        /// <summary>
        /// Same dispatch, validation and first-result-wins pattern as
        /// OpenScribeProjectSettingsAsync. newLesson chooses the success wording and turns off
        /// refreshRecent.
        /// </summary>
        private Task<ScribeActionResult> OpenScribeCourseEditorAsync(
            bool newLesson,
            object expectedDatabase,
            System.Threading.CancellationToken token)
        {
            var opened = new System.Threading.Tasks.TaskCompletionSource<ScribeActionResult>(
                System.Threading.Tasks.TaskCreationOptions.RunContinuationsAsynchronously);
            Dispatcher.BeginInvoke((Action)(() =>
            {
                if (token.IsCancellationRequested)
                {
                    opened.TrySetCanceled();
                    return;
                }
                if (!ReferenceEquals(expectedDatabase, StateData.Database) || !IsAdministrator ||
                    !btnCourseEditor.IsEnabled)
                {
                    opened.TrySetResult(ScribeActionResult.Failure(
                        "The project or permissions changed. Try the link again."));
                    return;
                }
                try
                {
                    RibbonBackstage.IsOpen = false;
                    ShowCourseEditor(() => opened.TrySetResult(ScribeActionResult.Success(newLesson
                        ? "Opened New Lesson in the Course Editor. Choose a location, then select Add Lesson."
                        : "Opened the Course Editor.")), refreshRecent: !newLesson);
                    opened.TrySetResult(ScribeActionResult.Failure("The Course Editor did not open."));
                }
                catch (Exception ex)
                {
                    opened.TrySetResult(ScribeActionResult.Failure(
                        "The Course Editor could not open: " + ex.Message));
                }
            }), DispatcherPriority.Background);
            return opened.Task;
        }

        /// <summary>
        /// Maps a settings section key to its display title; an unrecognised key is returned
        /// unchanged, so "foo" yields "foo".
        /// </summary>
        private static string SettingsSectionTitle(string section)
        {
            switch (section)
            {
                case "general": return "General";
                case "viewer": return "Viewer";
                case "storyboard_types": return "Storyboard Types";
                case "media_text": return "Media & Text";
                case "package": return "Package";
                case "classification": return "Classification";
                default: return section;
            }
        }

        /// <summary>
        /// Builds the reference manager, subscribes to state, server and layout events, picks up
        /// the current storyboard, ensures the custom dictionary exists and starts the write-lock
        /// watch.
        /// </summary>
        private void Initialize()
        {
            // MostRecentlyUsedData holds the JSON written by ReferenceManager.ToJsonString, as
            // SeedGettingStartedProject does; when it is empty the manager starts with no saved
            // list.
            if (String.IsNullOrEmpty(Properties.Settings.Default.MostRecentlyUsedData))
            {
                _referenceManager = new ReferenceManager(Environment.UserName, Environment.MachineName);
            }
            else
            {
                _referenceManager = new ReferenceManager(Properties.Settings.Default.MostRecentlyUsedData, Environment.UserName, Environment.MachineName);
            }

            RibbonBackstage.IsOpenChanged += OnBackstageOpenChange;
            StateData.DatabaseChanged += OnDatabaseChanged;
            StateData.LessonReplaced += OnLessonReplaced;
			StateData.LessonChanged += (object s, EventArgs args) => { UpdateOrphanedStoryboardCount(); };
			StateData.LessonUpdated += OnLessonUpdated;
			StateData.StoryboardChanged += OnStoryboardChanged;
			StateData.LessonLockChanged += OnLessonLockChanged;
			StateData.ProjectPropsChanged += OnProjectPropsChanged;
            Components.ConnectServerManager.DatabaseChanging += OnConnectServerDatabaseChanging;
            Components.ConnectServerManager.DataChanged += OnDataChanged;
            // On an update whose data is a storyboard, only that storyboard is refreshed on the
            // map. Any other update refreshes the map's current storyboard, and only if one is
            // selected.
            Components.ConnectServerManager.DataChanged += ((object o, DataChangedEventArgs args) =>
            {
                if (args.ChangeType == DataChangeTypes.Updated)
                {
                    var sb = args.NewData as Impression.Persistence.Storyboard;
                    if (sb != null)
                    {
                        MainLessonMap.UpdateStoryboard(sb.SBID);
                    }
                    else if (StateData.Storyboard != null)
                    {
                        MainLessonMap.UpdateStoryboard();
                    }
                }
            });
            ProjectProperties.StoryboardTypesChanged += OnStoryboardTypesChanged;
            ProjectProperties.ProjectPropertiesReady += OnProjectPropertiesReady;
            ProjectProperties.LessonChanged += OnLessonDataChanged;
            NewProjectDialog.StoryboardTypesChanged += OnStoryboardTypesChanged;
            LayoutManager.LayoutChanged += OnLayoutsChanged;

            // Going through the setter also saves the storyboard's SBID as LastSelected.
            CurrentStoryboard = StateData.Storyboard;

            CustomDictionaryService.EnsureExists();
            InitializeWriteLockWatch();
        }

        /// <summary>
        /// A burst of property changes within 100 ms produces one update. The preview tab stays
        /// disabled unless the general properties set SupportsPreview.
        /// </summary>
        private void OnProjectPropsChanged(object sender, EventArgs e)
        {
            _debounceTimer.Debounce(100, param =>
            {
                _previewTab.IsEnabled = ProjectProperties.General.GetBoolean("SupportsPreview", false);
            });
        }

#region Properties
        /// <summary>
        /// Gets or sets the current storyboard
        /// </summary>
        public Storyboard CurrentStoryboard
        {
            get { return _currentStoryboard; }
            set
            {
                _currentStoryboard = value;

                // Each non-null assignment writes and saves LastSelected. Assigning null clears
                // the field but leaves the last saved id in place.
                if (value != null)
                {
                    Properties.Settings.Default.LastSelected = value.SBID;
                    Properties.Settings.Default.Save();
                }

                NotifyPropertyChanged("CurrentStoryboard");
                // LastModified is computed from the current storyboard, so it must be raised
                // whenever the storyboard changes.
                NotifyPropertyChanged("LastModified");
            }
        }

        /// <summary>
        /// Gets a string containing the last storyboard modification, or null if the storyboard has not been set
        /// If the storyboard has no LastModified property, this will return "by unknown"
        /// </summary>
        public string LastModified
        {
            // Null without a storyboard; "by unknown" when the storyboard lacks a LastModified
            // property.
            get
            {
                if (_currentStoryboard != null)
                {
                    return _currentStoryboard.Properties.GetString("LastModified", "by unknown");
                }

                return null;
            }
        }

        /// <summary>
        /// Gets a string for the current project title and current lesson title
        /// Or "No Project" if no project is available
        /// </summary>
        public string ProjectTitle
        {
            // Yields "Project : Lesson", or "Project : [No lesson]" with no lesson loaded. An
            // exception while reading titles produces an empty string rather than reaching the
            // binding.
            get
            {
                string result;
                if (StateData.Database != null)
                {
                    try
                    {
                        result = string.Format("{0} : {1}", StateData.Database.Title, StateData.Lesson != null ? StateData.Lesson.Title : "[No lesson]");
                    }
                    catch
                    {
                        result = "";
                    }
                    
                }
                else
                {
                    return "No Project";
                }

                return result;
            }
        }

        /// <summary>
        /// A SQL database counts only when it is the same instance recorded in _superuserDatabase
        /// and _isSuperuser is set. Any other database type, or no database, gives true. An
        /// exception is reported without notifying the user and gives false.
        /// </summary>
        public bool IsSuperUser
        {
            get
            {
                try
                {
                    if (StateData.Database == null)
                        return true; // Not true or false... It's undefined.

                    var sqlDb = StateData.Database as SQLContentDatabase;
                    if (sqlDb != null)
                    {
                        return ReferenceEquals(sqlDb, _superuserDatabase) && _isSuperuser;
                    }
                }
                catch (Exception ex)
                {
                    DatabaseFailure.Report("check superuser access", ex, notifyUser: false);
                    return false;
                }

                return true;
            }
        }

        /// <summary>
        /// False when no database is open or the rights check throws.
        /// </summary>
        public bool IsAdministrator
        {
            get
            {
                try
                {
                    return StateData.Database?.HasAccessRights(DatabaseAccessRights.Administrator) ?? false;
                }
                catch
                {
                    return false;
                }
            }
        }

        public bool LessonMapStoryboardSelected
        {
            get => false;
        }

        /// <summary>
        /// Gets or sets the list of storyboard types
        /// </summary>
        public List<StoryboardType> StoryboardsList
        {
            get { return _storyboardsList; }
            set
            {
                // Sorted by category text, then by name ignoring case, so "beta" and "Alpha" in
                // one category become "Alpha", "beta".
                List<StoryboardType> stypes = value.OrderBy(o => o.Category.ToString()).ThenBy(o => o.Name, StringComparer.OrdinalIgnoreCase).ToList();

                _storyboardsList = stypes;
                NotifyPropertyChanged("StoryboardsList");
            }
        }

        /// <summary>
        /// Gets the list of currently configured apps to add to the connect tab
        /// </summary>
        public ObservableCollection<Fluent.Button> ConnectApps
        {
            // Builds a new set of buttons on every read, each with its own click handler; nothing
            // is cached. An app marked AdministratorOnly is included for administrators or
            // superusers.
            get
            {
                List<Fluent.Button> buttons = new List<Fluent.Button>();
                var apps = ProjectProperties.GetApps();

                foreach (var app in apps)
                {
                    if (!app.GetBoolean("AdministratorOnly", false) || IsAdministrator || IsSuperUser)
                    {
                        var tb = new Fluent.Button();
                        tb.Header = app.GetString("Caption", "");
                        // ApplicationType 1, the default, gets the web icon; any other value gets
                        // the executable icon.
                        tb.LargeIcon = app.GetInt("ApplicationType", 1) == 1 ? "Images/icon-connectWeb.png" : "Images/icon-connectExecutable.png";
                        tb.Icon = tb.LargeIcon;

                        // Called after the default icons are assigned.
                        LoadExtensionIcon(tb, app);

                        tb.Click += new RoutedEventHandler(OnConnectAppClicked);
                        tb.Margin = new Thickness(10, 0, 10, 0);

                        tb.MinWidth = 60;
                        tb.Content = app;
                        buttons.Add(tb);

                        //	Apps set to show only when a lesson is loaded follow the loaded lesson's visibility.
                        if (app.GetInt("ShowWhen", 1) == 2)
                        {
                            // Binds to the static StateData.Lesson property through a "(0)"
                            // PropertyPath built from its PropertyInfo; the converter turns the
                            // lesson's null or non-null state into visibility.
                            var lessonProperty = typeof(StateData).GetProperty("Lesson");
                            var lessonPath = new PropertyPath("(0)", lessonProperty);
                            var visibilityBinding = new System.Windows.Data.Binding
                            {
                                Path = lessonPath,
                                Mode = System.Windows.Data.BindingMode.TwoWay,
                                Converter = new NullVisibilityConverter()
                            };
                            System.Windows.Data.BindingOperations.SetBinding(tb, UIElement.VisibilityProperty, visibilityBinding);
                        }
                    }
                }

                return new ObservableCollection<Fluent.Button>(buttons);
            }
        }

        /// <summary>
        /// Gets or sets a status for the current lesson
        /// </summary>
        public string LessonStatus
        {
            get { return _lessonStatus; }
            set
            {
                _lessonStatus = value;
                NotifyPropertyChanged("LessonStatus");
            }
        }

        /// <summary>
        /// Gets or sets the custom dictionary path from the settings
        /// </summary>
        public string CustomDictionaryPath
        {
            get { return _customDictionaryPath; }
            set
            {
                _customDictionaryPath = value;
                NotifyPropertyChanged("CustomDictionaryPath");
            }
        }

        /// <summary>
        /// Returns or Sets whether the Welcome tab shows by default
        /// </summary>
        public bool DontShowWelcomeAgain
        {
            get
            {
                // Stored inverted as ShowWelcomeOnStartup. The setter saves at once and updates
                // the tab, but raises no PropertyChanged.
                return !Properties.Settings.Default.ShowWelcomeOnStartup;
            }
            set
            {
                Properties.Settings.Default.ShowWelcomeOnStartup = !value;
                Properties.Settings.Default.Save();

                UpdateWelcomeTabVisibility();
            }
        }
#endregion
        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Notifies the bindings of property changes
        /// </summary>
        /// <param name="info">String</param>
        protected void NotifyPropertyChanged(String info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        #endregion

        #region Event Handlers

        /// <summary>
        /// IsSuperUser and IsAdministrator have no backing fields, so bindings only re-read them
        /// when they are raised explicitly.
        /// </summary>
        private void OnConnectorDataBaseConnected(object sender, EventArgs e)
        {
            //	Reset part of the UI, now that there is a superuser flag
            NotifyPropertyChanged("IsSuperUser");
            NotifyPropertyChanged("IsAdministrator");
        }

        /// <summary>
        /// Handles the result of the automatic startup load. Any non-success result re-enables the
        /// window and closes the splash before a message box is shown. The finally block calls
        /// CompleteStartupProjectLoad again, so the window is re-enabled on every path, including
        /// exceptions. The Getting Started seeding runs after any result that does not throw.
        /// </summary>
        private async void OnApplicationLoaded(object sender, DatabaseLoadStatusEventArgs e)
        {
            try
            {
                if (e.Result != DatabaseLoadResults.Success)
                {
                    CompleteStartupProjectLoad();
                    Impression.Components.LoadingInfo.Tasks.Add(
                        "Project was not opened. Choose a project or retry the connection.");
                }

                // An empty status message is shown as "Unknown".
                string error = String.IsNullOrEmpty(e.StatusMessage) ? "Unknown" : e.StatusMessage;
                switch (e.Result)
                {
                    case DatabaseLoadResults.Invalid:
                        MessageBox.Show(this, string.Format("Database is invalid.\n\nError: {0}", error), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                        break;
                    case DatabaseLoadResults.Failed:
                        MessageBox.Show(this, string.Format("Database failed to load.\n\nError: {0}", error), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                        break;
                    case DatabaseLoadResults.Missing:
                        // Only file-based MDB databases have a filename to show; other types get a
                        // generic connection message.
                        var cdb = e.Database as MDBContentDatabase;
                        if (cdb != null)
                        {
                            MessageBox.Show(this, string.Format("Database could not be found.\n\nFilename: {0}", cdb.Filename), "Database Status", MessageBoxButton.OK, MessageBoxImage.Information);
                        }
                        else
                        {
                            MessageBox.Show(this, "Could not connect to database.", "Database Status", MessageBoxButton.OK, MessageBoxImage.Information);
                        }
                        break;
                    case DatabaseLoadResults.Success:
                        // The load type is recorded as Auto, while InitializeProject itself is
                        // passed Unknown.
                        ProjectLoader.ProjectLoadType = ProjectLoader.ProjectLoadTypes.Auto;
                        await InitializeProject(ProjectLoader.ProjectLoadTypes.Unknown);
                        NotifyPropertyChanged("IsSuperUser");
                        NotifyPropertyChanged("IsAdministrator");
                        break;
                    case DatabaseLoadResults.Unknown:
                    case DatabaseLoadResults.Canceled:
                    default:
                        break;
                }

                SeedGettingStartedProject();
            }
            catch (Exception ex)
            {
                CompleteStartupProjectLoad();
                DatabaseFailure.Report("open the last project", ex, notifyUser: true);
            }
            finally
            {
                CompleteStartupProjectLoad();
            }
        }

        /// <summary>
        /// Disabling the window also makes each write-lock check return immediately. The splash
        /// shows the title of the first saved reference, or nothing when there are no references or
        /// no splash.
        /// </summary>
        private void BeginStartupProjectLoad()
        {
            IsEnabled = false;
            var last = _referenceManager?.GetDatabaseReferences().FirstOrDefault();
            (System.Windows.Application.Current as App)?.SplashWindowInstance?.ShowProjectLoading(last?.Title);
        }

        /// <summary>
        /// Reverses BeginStartupProjectLoad: the window is enabled again and the splash is closed.
        /// </summary>
        private void CompleteStartupProjectLoad()
        {
            IsEnabled = true;
            ((App)System.Windows.Application.Current).CloseSplash();
        }

        /// <summary>
        /// Runs at most once per user setting. If TrySeed returns false or an exception occurs, the
        /// flag is not saved, so the next launch tries again; errors are only traced.
        /// </summary>
        private void SeedGettingStartedProject()
        {
            if (Properties.Settings.Default.GettingStartedProjectSeeded || _referenceManager == null)
                return;

            try
            {
                if (!GettingStartedProject.TrySeed(_referenceManager))
                    return;

                var references = _referenceManager.GetDatabaseReferences();
                // Removes each fetched reference from index ReferenceLimit upward. For example,
                // with a limit of 10 and 12 references, the loop visits indices 10 and 11.
                for (int i = DatabaseInitializer.ReferenceLimit; i < references.Count; i++)
                    _referenceManager.Remove(references[i]);

                // The trimmed reference list and the seeded flag are saved together in a single
                // Save.
                Properties.Settings.Default.MostRecentlyUsedData = _referenceManager.ToJsonString();
                Properties.Settings.Default.GettingStartedProjectSeeded = true;
                Properties.Settings.Default.Save();
            }
            catch (Exception ex)
            {
                Trace.TraceError("[MainWindow] Could not seed Getting Started project: " + ex);
            }
        }

        /// <summary>
        /// Handles a database the user opened. The Invalid result and the unknown or default
        /// results both put red text in _mdbErrorDisplay, using a generic message when
        /// DatabaseInitializer.StatusMessage is empty. On success, the load type is User both for
        /// ProjectLoader and for the InitializeProject call.
        /// </summary>
        private async Task OnMDBLoaded(object sender, DatabaseLoadStatusEventArgs e)
        {
            string error = String.IsNullOrEmpty(e.StatusMessage) ? "Unknown" : e.StatusMessage;
            switch (e.Result)
            {
                case DatabaseLoadResults.Invalid:
                    _mdbErrorDisplay.Children.Clear();
                    // Replaces any earlier error text instead of adding to it.
                    _mdbErrorDisplay.Children.Add(new TextBlock
                    {
                        Text = string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Error: Database is not a Valid Impression Scribe database." : error,
                        Foreground = Brushes.Red,
                        FontSize = 16,
                        TextWrapping = TextWrapping.Wrap
                    });
                    MessageBox.Show(this, string.Format("Database is invalid.\n\nError: {0}", error), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                    break;
                case DatabaseLoadResults.Missing:
                    var cdb = e.Database as MDBContentDatabase;
                    if (cdb != null)
                    {
                        MessageBox.Show(this, string.Format("Database could not be found.\n\nFilename: {0}", cdb.Filename), "Database Status", MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                    break;
                case DatabaseLoadResults.Canceled:
                    MessageBox.Show(this, string.Format("Database load was canceled.\n\nError: {0}", error), "Database Status", MessageBoxButton.OK, MessageBoxImage.Information);
                    break;
                case DatabaseLoadResults.Success:
                    ProjectLoader.ProjectLoadType = ProjectLoader.ProjectLoadTypes.User;
                    await InitializeProject(ProjectLoader.ProjectLoadTypes.User);
                    NotifyPropertyChanged("IsSuperUser");
                    NotifyPropertyChanged("IsAdministrator");
                    break;
                case DatabaseLoadResults.Unknown:
                default:
                    _mdbErrorDisplay.Children.Clear();
                    _mdbErrorDisplay.Children.Add(new TextBlock
                    {
                        Text = string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Error: Database is not a Valid Impression Scribe database." : error,
                        Foreground = Brushes.Red,
                        FontSize = 16,
                        TextWrapping = TextWrapping.Wrap
                    });
                    MessageBox.Show(this, string.Format("Database failed to load.\n\nError: {0}", error), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                    break;
            }
        }
        #endregion
    }
}
