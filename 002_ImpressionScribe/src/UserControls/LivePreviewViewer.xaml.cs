/*
 * Hosts a WebView2 browser that shows a live preview of the current lesson. A local preview server
 * serves the page at a URL built from the project's viewer settings. Changes to the lesson,
 * database and project-properties dependency properties feed a debounced update path: it registers
 * a preview application with the server, builds the localhost URI and navigates once the control
 * is ready. Navigation failures trigger a throttled wake that registers again and navigates again;
 * browser or renderer crashes, and lesson or database switches, swap in a fresh WebView2 instance,
 * with a bounded retry count. Console errors from the DevTools Log domain and page script dialogs
 * are collected into notification lists for the UI, while two timers keep the server alive and
 * write periodic focus and input traces.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Impression.Components;
using Impression.Connect;
using Impression.DB;
using Impression.Persistence;
using ImpressionScribe.Dialogs;
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using Newtonsoft.Json;


namespace ImpressionScribe.UserControls
{
    public partial class LivePreviewViewer : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Working copy of the lesson the preview is built from. UpdatePreview(props, lesson)
        /// compares its arguments to this field and to _projectProps by reference, so requests
        /// queued for an older context are dropped.
        /// </summary>
        private Lesson _lesson;
        private PersistedPropertiesCollection _projectProps;
        /// <summary>
        /// The application registered with the preview server. Setting it to null makes the next
        /// update register again and re-read the viewer path from the project properties.
        /// </summary>
        private ConnectApp _connectApp;
        private BrowserSize _currentBrowserSize;
        /// <summary>
        /// Bumped by CancelPendingPreview. A debounced update captures the value when it is queued
        /// and discards itself if the value changed before it runs.
        /// </summary>
        private int _previewUpdateGeneration;

        /// <summary>
        /// Shared WebView2 environment, reused by every control instance created during recovery.
        /// It is set to null after a browser process exit, so the next initialization creates a new
        /// one.
        /// </summary>
        private CoreWebView2Environment _webViewEnvironment;
        /// <summary>
        /// Guard flags: initialization, recovery and wake each check some of these and return early
        /// rather than start while another of them is running.
        /// </summary>
        private bool _isRecoveringWebView;
        /// <summary>
        /// Counts unforced recoveries that follow each other within two seconds. Past three,
        /// recovery stops and posts an error notification instead.
        /// </summary>
        private int _webViewRecoveryAttempts;
        /// <summary>
        /// Set after a browser or renderer process failure and by a database switch. While it is
        /// set, the next lesson assignment forces a recovery; a recovery that doesn't throw clears
        /// it.
        /// </summary>
        private bool _hasWebViewProcessFailure;
        private bool _isInitializingWebView;
        /// <summary>
        /// True only after CoreWebView2 setup has finished. Until then the PreviewURI setter keeps
        /// the URI in the field and doesn't touch Source.
        /// </summary>
        private bool _isWebViewReady;
        private bool _isWakingPreview;
        /// <summary>
        /// Counts wakes that follow each other within five seconds. A fourth one in a row escalates
        /// to a forced recovery.
        /// </summary>
        private int _previewWakeAttempts;
        private DispatcherTimer _previewHeartbeatTimer;
        private DispatcherTimer _diagnosticTimer;
        /// <summary>
        /// The snapshot script call still in flight. While it is non-null, a new probe tick only
        /// logs its age instead of starting another call.
        /// </summary>
        private Task<string> _diagnosticProbe;
        private DateTime _diagnosticProbeStarted;
        /// <summary>
        /// Incremented on each WebView2 initialization, so trace lines and probe results can be
        /// matched to the control instance they came from.
        /// </summary>
        private int _diagnosticGeneration;

        /// <summary>
        /// First entry in the size picker. Its zero width and height make BrowserWidth and
        /// BrowserHeight report 0.
        /// </summary>
        private readonly BrowserSize DEFAULT_BROWSER_SIZE = new BrowserSize("Responsive", 0, 0);

        public Dictionary<string, string> MessageTypesStrings = new Dictionary<string, string>
        {
            { "TypeError", "typeerror" },
            { "Uncaught ReferenceError", "uncaught referenceerror" }
        };

        /// <summary>
        /// Dependency properties set or bound by the host. Each change callback routes to the
        /// matching Set method, which cancels any pending update before adopting the new value.
        /// </summary>
        public static readonly DependencyProperty LessonProperty =
            DependencyProperty.Register(
                nameof(Lesson), typeof(Lesson), typeof(LivePreviewViewer),
                new FrameworkPropertyMetadata(null, OnLessonChanged));

        public static readonly DependencyProperty DatabaseProperty =
            DependencyProperty.Register(
                nameof(Database), typeof(ContentDatabase), typeof(LivePreviewViewer),
                new FrameworkPropertyMetadata(null, OnDatabaseChanged));

        public static readonly DependencyProperty ProjectPropsProperty =
            DependencyProperty.Register(
                nameof(ProjectProps), typeof(PersistedPropertiesCollection), typeof(LivePreviewViewer),
                new FrameworkPropertyMetadata(null, OnProjectPropsChanged));

        public Lesson Lesson
        {
            get { return (Lesson)GetValue(LessonProperty); }
            set { SetValue(LessonProperty, value); }
        }

        public ContentDatabase Database
        {
            get { return (ContentDatabase)GetValue(DatabaseProperty); }
            set { SetValue(DatabaseProperty, value); }
        }

        public PersistedPropertiesCollection ProjectProps
        {
            get { return (PersistedPropertiesCollection)GetValue(ProjectPropsProperty); }
            set { SetValue(ProjectPropsProperty, value); }
        }

        private bool _previewIsEnabled = true;
        /// <summary>
        /// Assigning this has no equality check, so every assignment writes the flag to the browser
        /// settings again. When the value is true, it also queues an update and reloads the page.
        /// </summary>
        public bool PreviewIsEnabled
        {
            get { return _previewIsEnabled; }
            set
            {
                _previewIsEnabled = value;
                UpdatePreviewEnabled(value);
                NotifyPropertyChanged(nameof(PreviewIsEnabled));
            }
        }

        private string _mediaPath = string.Empty;
        private string _viewerPath = string.Empty;

        private Uri _previewURI = new Uri("about:blank");
        private bool _enableAudio = true;
        /// <summary>
        /// Muting is the inverse of this flag. If the CoreWebView2 doesn't exist yet, the
        /// assignment throws and is only logged; initialization later applies the stored value
        /// through IsMuted = !EnableAudio.
        /// </summary>
        public bool EnableAudio
        {
            get { return _enableAudio; }
            set
            {
                _enableAudio = value;
                try
                {
                    webView.CoreWebView2.IsMuted = !value;
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.Message);
                }
                NotifyPropertyChanged(nameof(EnableAudio));
            }
        }

        private bool _shouldAutoUpdate = true;
        public bool ShouldAutoUpdate
        {
            get { return _shouldAutoUpdate; }
            set
            {
                _shouldAutoUpdate = value;
                NotifyPropertyChanged(nameof(ShouldAutoUpdate));
            }
        }

        /// <summary>
        /// Reading this never returns null. While preview is disabled, any assigned URI is replaced
        /// with about:blank. Source is only pushed after initialization has completed and while it
        /// isn't running; otherwise the end of initialization applies the stored value.
        /// </summary>
        public Uri PreviewURI
        {
            get { return _previewURI ?? new Uri("about:blank"); }
            private set
            {
                _previewURI = _previewIsEnabled ? value : new Uri("about:blank");
                NotifyPropertyChanged(nameof(PreviewURI));
                try
                {
                    if (webView != null && _isWebViewReady && !_isInitializingWebView && webView.Source != _previewURI)
                    {
                        webView.Source = _previewURI;
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("WebView2 navigation update failed: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// A null value is ignored, so the current size is never cleared. Width and height
        /// notifications are raised too, because both are derived from this value.
        /// </summary>
        public BrowserSize CurrentBrowserSize
        {
            get { return _currentBrowserSize; }
            private set
            {
                if (value == null)
                    return;

                _currentBrowserSize = value;
                NotifyPropertyChanged(nameof(CurrentBrowserSize));
                NotifyPropertyChanged(nameof(BrowserWidth));
                NotifyPropertyChanged(nameof(BrowserHeight));
            }
        }

        private ObservableCollection<BrowserSize> _browserSizes = new ObservableCollection<BrowserSize>();
        public ObservableCollection<BrowserSize> BrowserSizes
        {
            get { return _browserSizes; }
            set
            {
                _browserSizes = value;
                NotifyPropertyChanged(nameof(BrowserSizes));
            }
        }

        public int BrowserWidth
        {
            get { return CurrentBrowserSize == null ? 0 : CurrentBrowserSize.Width; }
        }

        public int BrowserHeight
        {
            get { return CurrentBrowserSize == null ? 0 : CurrentBrowserSize.Height; }
        }

        private ObservableCollection<DialogNotification> _dialogNotifications = new ObservableCollection<DialogNotification>();
        public ObservableCollection<DialogNotification> DialogNotifications
        {
            get { return _dialogNotifications; }
            set
            {
                _dialogNotifications = value;
                NotifyPropertyChanged(nameof(DialogNotifications));
                NotifyPropertyChanged(nameof(HasDialogNotification));
            }
        }
        /// <summary>
        /// ObservableCollection changes don't raise notifications for these computed properties, so
        /// every method that adds to or clears the lists raises them itself.
        /// </summary>
        public bool HasDialogNotification => _dialogNotifications.Count > 0;

        private ObservableCollection<ErrorNotification> _errorNotifications = new ObservableCollection<ErrorNotification>();
        public ObservableCollection<ErrorNotification> ErrorNotifications
        {
            get { return _errorNotifications; }
            set
            {
                _errorNotifications = value;
                NotifyPropertyChanged(nameof(ErrorNotifications));
                NotifyPropertyChanged(nameof(ErrorNotificationCount));
                NotifyPropertyChanged(nameof(HasErrorNotification));
            }
        }
        public string ErrorNotificationCount => _errorNotifications.Count.ToString();
        public bool HasErrorNotification => _errorNotifications.Count > 0;

        /// <summary>
        /// Used by UpdatePreview() with a 100 ms interval; CancelPendingPreview cancels whatever it
        /// holds.
        /// </summary>
        private DebounceDispatcher _debounceTimer = new DebounceDispatcher();
        private DateTime _lastWebViewRecoveryUtc = DateTime.MinValue;
        /// <summary>
        /// Lesson ID last seen by SetLesson. Empty means no previous lesson, so the first lesson
        /// assigned isn't treated as a change.
        /// </summary>
        private string _lastPreviewLessonID = string.Empty;
        private DateTime _lastPreviewWakeUtc = DateTime.MinValue;
        private DateTime _lastPreviewHeartbeatUtc = DateTime.MinValue;

        /// <summary>
        /// Design-time instances skip the timers and WebView2 setup. At runtime the diagnostic
        /// timer runs only between Loaded and Unloaded, while the heartbeat starts here.
        /// </summary>
        public LivePreviewViewer()
        {
            InitializeComponent();
            // Makes the control its own binding source, so its properties are available to
            // bindings in its markup.
            DataContext = this;
            cbBrowserSizesList.ItemsSource = BrowserSizes;

            if (!DesignerProperties.GetIsInDesignMode(this))
            {
                TracePreview("diagnostics started exe=" +
                    System.Reflection.Assembly.GetEntryAssembly()?.Location);
                _diagnosticTimer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(15) };
                _diagnosticTimer.Tick += ProbePreview;
                Loaded += (s, e) =>
                {
                    TracePreview("loaded");
                    _diagnosticTimer.Start();
                    // UpdatePreview returns early while IsLoaded is false, so any update requested
                    // before loading is repeated here.
                    UpdatePreview();
                };
                Unloaded += (s, e) =>
                {
                    // Bumping the generation here keeps a debounced update from running against a
                    // control that has left the tree.
                    CancelPendingPreview("unloaded");
                    TracePreview("unloaded");
                    _diagnosticTimer.Stop();
                };
                IsVisibleChanged += (s, e) => TracePreview("visibility changed");
                IsEnabledChanged += (s, e) => TracePreview("enabled changed");
                StartPreviewHeartbeat();
                // InitializeAsync is async void, so the constructor doesn't wait for it. Any URI
                // set in the meantime stays in the field and is applied when initialization
                // finishes.
                InitializeAsync();
            }
        }

        /// <summary>
        /// Injected into every new document. It installs once per window, since the global marker
        /// makes repeated runs return, and counts the listed events in the capture phase, recording
        /// the last event name and time.
        /// </summary>
        private const string InputDiagnosticScript = @"(() => {
            if (window.__scribeInputDiagnostics) return;
            const d = window.__scribeInputDiagnostics = { pointerdown: 0, pointerup: 0,
                keydown: 0, focusin: 0, focusout: 0, lastEvent: '', lastAt: 0 };
            for (const name of ['pointerdown', 'pointerup', 'keydown', 'focusin', 'focusout'])
                document.addEventListener(name, () => {
                    d[name]++; d.lastEvent = name; d.lastAt = Date.now();
                }, { capture: true, passive: true });
        })();";

        /// <summary>
        /// Reads the counters plus focus, readyState, visibility, active element and pointer lock
        /// for the top window and up to ten child frames per level, two frame levels deep. A frame
        /// that throws on access reports inaccessibleFrame, so the rest of the snapshot still
        /// returns.
        /// </summary>
        private const string InputDiagnosticSnapshot = @"(() => {
            const read = (w, depth) => {
                try {
                    const d = w.document;
                    return { events: w.__scribeInputDiagnostics || null,
                        focused: d.hasFocus(), ready: d.readyState, visibility: d.visibilityState,
                        activeTag: d.activeElement ? d.activeElement.tagName : null,
                        pointerLock: !!d.pointerLockElement,
                        frames: depth < 2 ? Array.from(w.frames).slice(0, 10).map(f => read(f, depth + 1)) : [] };
                } catch (_) { return { inaccessibleFrame: true }; }
            };
            return read(window, 0);
        })();";

        /// <summary>
        /// Eight hex characters from a new GUID. They tag every trace line from this control
        /// instance, so logs from several instances or runs can be told apart.
        /// </summary>
        private readonly string _diagnosticSession = Guid.NewGuid().ToString("N").Substring(0, 8);

        /// <summary>
        /// Builds one log line with the control, window, WebView focus and mouse-capture state.
        /// Null-conditional reads leave empty values when there is no window or WebView, and any
        /// exception is swallowed so tracing never breaks the caller.
        /// </summary>
        private void TracePreview(string message)
        {
            try
            {
                Window window = Window.GetWindow(this);
                Logger.LogText("LivePreviewDiag session=" + _diagnosticSession +
                    " pid=" + System.Diagnostics.Process.GetCurrentProcess().Id +
                    " generation=" + _diagnosticGeneration + " " + message +
                    " | enabled=" + IsEnabled + " previewEnabled=" + PreviewIsEnabled +
                    " visible=" + IsVisible + " windowActive=" + window?.IsActive +
                    " windowEnabled=" + window?.IsEnabled + " webEnabled=" + webView?.IsEnabled +
                    " webVisible=" + webView?.IsVisible + " webFocus=" + webView?.IsKeyboardFocusWithin +
                    " mouseOver=" + webView?.IsMouseOver + " focusedType=" + Keyboard.FocusedElement?.GetType().Name +
                    " capturedType=" + Mouse.Captured?.GetType().Name +
                    " initializing=" + _isInitializingWebView + " recovering=" + _isRecoveringWebView);
            }
            catch { }
        }

        /// <summary>
        /// Runs on the 15-second diagnostic timer and from the refresh button. It skips when the
        /// control is hidden, unloaded or disabled, or has no CoreWebView2, and allows only one
        /// script call in flight.
        /// </summary>
        private async void ProbePreview(object sender, EventArgs e)
        {
            if (!IsLoaded || !IsVisible || !PreviewIsEnabled || webView?.CoreWebView2 == null) return;
            if (_diagnosticProbe != null)
            {
                TracePreview("probe still pending ageSeconds=" + (DateTime.UtcNow - _diagnosticProbeStarted).TotalSeconds.ToString("F0"));
                return;
            }

            Task<string> probe = null;
            try
            {
                int generation = _diagnosticGeneration;
                _diagnosticProbeStarted = DateTime.UtcNow;
                probe = webView.CoreWebView2.ExecuteScriptAsync(InputDiagnosticSnapshot);
                _diagnosticProbe = probe;
                // A timeout after 3000 ms only logs. The next await still waits for the script, so
                // a call that never returns keeps the slot taken and later ticks report it as
                // pending.
                if (await Task.WhenAny(probe, Task.Delay(3000)) != probe)
                {
                    TracePreview("probe TIMEOUT generation=" + generation);
                }
                string result = await probe;
                TracePreview("probe generation=" + generation + " result=" + result);
            }
            catch (Exception ex) { TracePreview("probe failed: " + ex.ToString()); }
            finally
            {
                // The slot is cleared only if it still holds this probe, because re-initialization
                // resets it and a newer probe may already occupy it.
                if (_diagnosticProbe == probe) _diagnosticProbe = null;
            }
        }

        /// <summary>
        /// Being async void, it has no caller to receive failures, so any exception from
        /// environment or control setup is traced and shown in a message box with the full details.
        /// </summary>
        private async void InitializeAsync()
        {
            try
            {
                await EnsureWebViewEnvironmentAsync();
                await InitializeWebViewControlAsync(webView);
            }
            catch (Exception ex)
            {
                TracePreview("initialization failed: " + ex.ToString());
                MessageBox.Show(
                    "WebView2 setup threw an exception:\n\n" + ex.ToString(),
                    "WebView2",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error
                );
            }
        }

        /// <summary>
        /// Creates the environment once and reuses it. A null browser folder lets WebView2 use the
        /// installed runtime, and the user data folder sits under the local application data
        /// folder, with CreateDirectory leaving an existing folder untouched.
        /// </summary>
        private async System.Threading.Tasks.Task EnsureWebViewEnvironmentAsync()
        {
            if (_webViewEnvironment != null)
                return;

            string userDataFolder = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Sybemex",
                "Impression",
                "Scribe",
                "WebView2"
            );

            Directory.CreateDirectory(userDataFolder);

            CoreWebView2EnvironmentOptions options = new CoreWebView2EnvironmentOptions();
            _webViewEnvironment = await CoreWebView2Environment.CreateAsync(null, userDataFolder, options);
        }

        /// <summary>
        /// Sets up one WebView2 control and returns at once if another initialization is running.
        /// The order matters: the ready flag is cleared before the core exists, and handlers,
        /// instrumentation and settings are attached before the ready flag is set and the stored
        /// URI is finally assigned.
        /// </summary>
        private async System.Threading.Tasks.Task InitializeWebViewControlAsync(WebView2 targetWebView)
        {
            if (targetWebView == null)
                return;

            if (_isInitializingWebView)
                return;

            // A new generation lets traces be matched to this instance. Clearing the probe slot
            // stops a probe stuck on the previous instance from blocking new probes.
            _diagnosticGeneration++;
            _diagnosticProbe = null;
            TracePreview("initialization starting");
            targetWebView.GotKeyboardFocus += (s, e) => TracePreview("WPF got keyboard focus");
            targetWebView.LostKeyboardFocus += (s, e) => TracePreview("WPF lost keyboard focus");
            targetWebView.IsEnabledChanged += (s, e) => TracePreview("WebView enabled changed");

            // Clearing ready before the awaits stops the PreviewURI setter from assigning Source
            // to a control that doesn't have its core yet.
            _isInitializingWebView = true;
            _isWebViewReady = false;

            try
            {
                await EnsureWebViewEnvironmentAsync();

                targetWebView.CoreWebView2InitializationCompleted += (s, e) =>
                {
                    if (!e.IsSuccess)
                        Console.WriteLine("WebView2 init failed: " + (e.InitializationException == null ? string.Empty : e.InitializationException.ToString()));
                };

                targetWebView.CreationProperties = new CoreWebView2CreationProperties
                {
                    AdditionalBrowserArguments = "--autoplay-policy=no-user-gesture-required"
                };

                await targetWebView.EnsureCoreWebView2Async(_webViewEnvironment);

                // Returning here leaves _isWebViewReady false, so later URI changes stay in the
                // field; the finally block still clears the initializing flag.
                if (targetWebView.CoreWebView2 == null)
                {
                    Console.WriteLine("WebView2 initialization completed without a CoreWebView2 instance.");
                    return;
                }

                TracePreview("initialized runtime=" + _webViewEnvironment.BrowserVersionString);
                targetWebView.CoreWebView2.NavigationStarting += (s, e) =>
                    TracePreview("navigation starting id=" + e.NavigationId);
                // A failure here is only traced; the preview works without the input counters, and
                // snapshots then show null events.
                try { await targetWebView.CoreWebView2.AddScriptToExecuteOnDocumentCreatedAsync(InputDiagnosticScript); }
                catch (Exception ex) { TracePreview("input instrumentation failed: " + ex.ToString()); }

                // Turns off the embedded browser's own shortcut keys, such as reload and find,
                // inside the preview.
                targetWebView.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = false;
                targetWebView.CoreWebView2.ProcessFailed += CoreWebView2_ProcessFailed;
                targetWebView.CoreWebView2.NavigationCompleted += CoreWebView2_NavigationCompleted;
                // Replaces the native context menu with a WPF one. The deferral keeps the WebView2
                // request open until the WPF menu closes; an item's Click sets SelectedCommandId
                // before Closed completes the deferral, and a menu closed without a click sets no
                // command.
                targetWebView.CoreWebView2.ContextMenuRequested += (sender, args) =>
                {
                    System.Collections.Generic.IList<CoreWebView2ContextMenuItem> MenuList = args.MenuItems;
                    CoreWebView2Deferral deferral = args.GetDeferral();
                    args.Handled = true;

                    ContextMenu cm = new ContextMenu();
                    TracePreview("context menu deferral opened");
                    cm.Closed += (s, ex) =>
                    {
                        TracePreview("context menu closing; completing deferral");
                        deferral.Complete();
                    };
                    PopulateContextMenu(args, MenuList, cm);
                    cm.IsOpen = true;
                };

                // Enabling the DevTools Log domain is what makes Log.entryAdded events arrive;
                // OnConsoleMessage keeps only error-level entries.
                await targetWebView.CoreWebView2.CallDevToolsProtocolMethodAsync("Log.enable", "{}");
                targetWebView.CoreWebView2.GetDevToolsProtocolEventReceiver("Log.entryAdded").DevToolsProtocolEventReceived += OnConsoleMessage;
                // With the default dialogs off, alert, confirm and prompt are raised to
                // CustomScriptDialogOpening instead of opening native windows.
                targetWebView.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = false;
                targetWebView.CoreWebView2.ScriptDialogOpening += CustomScriptDialogOpening;
                targetWebView.CoreWebView2.IsMuted = !EnableAudio;

                // Ready is set before Source is assigned, so later PreviewURI changes navigate
                // directly; this line applies whatever URI was stored while initialization ran.
                _isWebViewReady = true;
                targetWebView.Source = PreviewURI ?? new Uri("about:blank");
            }
            finally
            {
                _isInitializingWebView = false;
            }
        }

        /// <summary>
        /// Ignores completions while a wake is running, since the wake's own navigation lands here,
        /// and ignores completions for a blank preview. Success with a status below 500 resets the
        /// wake counter: a 404 resets it, a 503 goes on to ShouldWakePreview. The wake is posted to
        /// the dispatcher so it runs after this handler returns.
        /// </summary>
        private void CoreWebView2_NavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs e)
        {
            TracePreview("navigation completed id=" + e.NavigationId +
                " success=" + e.IsSuccess + " http=" + e.HttpStatusCode +
                " error=" + e.WebErrorStatus);
            if (_isWakingPreview) return;
            if (IsBlankPreviewUri(PreviewURI)) return;

            int httpStatusCode = e.HttpStatusCode;
            CoreWebView2WebErrorStatus webErrorStatus = e.WebErrorStatus;

            if (e.IsSuccess && httpStatusCode < 500)
            {
                _previewWakeAttempts = 0;
                return;
            }

            if (!ShouldWakePreview(e.IsSuccess, httpStatusCode, webErrorStatus)) return;

            Dispatcher.BeginInvoke(new Action(async () =>
            {
                await WakePreviewAsync(httpStatusCode, webErrorStatus);
            }));
        }

        /// <summary>
        /// Any HTTP status of 500 or above wakes, whatever the success flag says. Otherwise only a
        /// failed navigation with one of the listed connection-level errors wakes; any other
        /// status, such as OperationCanceled, returns false.
        /// </summary>
        private bool ShouldWakePreview(bool isSuccess, int httpStatusCode, CoreWebView2WebErrorStatus webErrorStatus)
        {
            if (httpStatusCode >= 500)
                return true;

            if (!isSuccess &&
                (webErrorStatus == CoreWebView2WebErrorStatus.ServerUnreachable ||
                 webErrorStatus == CoreWebView2WebErrorStatus.Timeout ||
                 webErrorStatus == CoreWebView2WebErrorStatus.ErrorHttpInvalidServerResponse ||
                 webErrorStatus == CoreWebView2WebErrorStatus.ConnectionAborted ||
                 webErrorStatus == CoreWebView2WebErrorStatus.ConnectionReset ||
                 webErrorStatus == CoreWebView2WebErrorStatus.Disconnected ||
                 webErrorStatus == CoreWebView2WebErrorStatus.CannotConnect ||
                 webErrorStatus == CoreWebView2WebErrorStatus.HostNameNotResolved ||
                 webErrorStatus == CoreWebView2WebErrorStatus.UnexpectedError))
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns if a wake, recovery or initialization is already running, or if there is no
        /// context or preview is off. The five-second window is measured from the previous wake,
        /// not the first: failures at 0, 2, 4 and 6 seconds count 1, 2, 3, 4, and the fourth resets
        /// the counter and forces a recovery.
        /// </summary>
        private async Task WakePreviewAsync(int httpStatusCode, CoreWebView2WebErrorStatus webErrorStatus)
        {
            if (_isWakingPreview || _isRecoveringWebView || _isInitializingWebView)
                return;

            if (_projectProps == null || _lesson == null || !PreviewIsEnabled)
                return;

            DateTime now = DateTime.UtcNow;
            if ((now - _lastPreviewWakeUtc).TotalSeconds < 5)
            {
                _previewWakeAttempts++;
            }
            else
            {
                _previewWakeAttempts = 1;
            }

            _lastPreviewWakeUtc = now;

            if (_previewWakeAttempts > 3)
            {
                _previewWakeAttempts = 0;
                await RecoverWebViewAsync("repeated preview navigation failures", true);
                return;
            }

            _isWakingPreview = true;

            try
            {
                string reason = httpStatusCode >= 500
                    ? "HTTP " + httpStatusCode
                    : webErrorStatus.ToString();

                // Dropping the registration makes the following update register the preview
                // application again and rebuild the URI from the current port and viewer path.
                _connectApp = null;
                UpdatePreview(_projectProps, _lesson);
                await Task.Delay(150);

                // Navigate is called explicitly because the rebuilt URI is usually equal to the
                // current Source, and the PreviewURI setter only assigns Source when it differs.
                if (webView?.CoreWebView2 != null && !IsBlankPreviewUri(PreviewURI))
                {
                    webView.CoreWebView2.Navigate(PreviewURI.ToString());
                }

                // Reported as a warning even though the new navigation hasn't completed yet; its
                // result comes through NavigationCompleted like any other.
                AddErrorNotification(new ErrorNotification(
                    "warning",
                    "Live Preview woke up after a navigation failure: " + reason + ".",
                    "Live Preview"
                ));
            }
            catch (Exception ex)
            {
                AddErrorNotification(new ErrorNotification(
                    "error",
                    "Live Preview wake failed: " + ex.Message,
                    "Live Preview"
                ));
            }
            finally
            {
                _isWakingPreview = false;
            }
        }

        /// <summary>
        /// Null counts as blank, and the comparison uses the string form of the URI without regard
        /// to case.
        /// </summary>
        private static bool IsBlankPreviewUri(Uri uri)
        {
            return uri == null || string.Equals(uri.ToString(), "about:blank", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Every failure is written to the console, the log and the trace. A browser process exit
        /// also invalidates the environment, so it is cleared and recreated during recovery.
        /// Renderer exits and hangs recover with the existing environment, and all other process
        /// kinds are only logged.
        /// </summary>
        private void CoreWebView2_ProcessFailed(object sender, CoreWebView2ProcessFailedEventArgs e)
        {
            string diagMessage =
                "Live Preview WebView2 process failure. " +
                "Kind=" + e.ProcessFailedKind + ", " +
                "Reason=" + e.Reason + ", " +
                "ExitCode=" + e.ExitCode + ", " +
                "Description=" + (e.ProcessDescription ?? string.Empty) + ", " +
                "Module=" + (e.FailureSourceModulePath ?? string.Empty);

            Console.WriteLine(diagMessage);

            Logger.LogText(diagMessage);
            TracePreview(diagMessage);

            switch (e.ProcessFailedKind)
            {
                case CoreWebView2ProcessFailedKind.BrowserProcessExited:
                    _hasWebViewProcessFailure = true;
                    _webViewEnvironment = null;
                    // Recovery is posted to the dispatcher so it runs after this event handler has
                    // returned, not inside the WebView2 callback.
                    Dispatcher.BeginInvoke(new Action(async () =>
                    {
                        await RecoverWebViewAsync(e.ProcessFailedKind.ToString());
                    }));
                    break;

                case CoreWebView2ProcessFailedKind.RenderProcessExited:
                case CoreWebView2ProcessFailedKind.RenderProcessUnresponsive:
                case CoreWebView2ProcessFailedKind.FrameRenderProcessExited:
                    _hasWebViewProcessFailure = true;
                    Dispatcher.BeginInvoke(new Action(async () =>
                    {
                        await RecoverWebViewAsync(e.ProcessFailedKind.ToString());
                    }));
                    break;

                case CoreWebView2ProcessFailedKind.UtilityProcessExited:
                case CoreWebView2ProcessFailedKind.SandboxHelperProcessExited:
                case CoreWebView2ProcessFailedKind.GpuProcessExited:
                case CoreWebView2ProcessFailedKind.PpapiPluginProcessExited:
                case CoreWebView2ProcessFailedKind.PpapiBrokerProcessExited:
                case CoreWebView2ProcessFailedKind.UnknownProcessExited:
                default:
                    break;
            }
        }

        /// <summary>
        /// Background priority lets input and rendering run ahead of the tick. Seeding the
        /// timestamp with the current time keeps the first tick from seeing a long gap.
        /// </summary>
        private void StartPreviewHeartbeat()
        {
            _lastPreviewHeartbeatUtc = DateTime.UtcNow;

            _previewHeartbeatTimer = new DispatcherTimer(DispatcherPriority.Background);
            _previewHeartbeatTimer.Interval = TimeSpan.FromMinutes(2);
            _previewHeartbeatTimer.Tick += OnPreviewHeartbeat;
            _previewHeartbeatTimer.Start();
        }

        /// <summary>
        /// Ticks come every two minutes; a gap of more than five minutes since the previous tick
        /// means ticks were held up, and the page is then reloaded. For example, ticks at minute 0
        /// and minute 7 give a 7-minute gap and a reload, while regular ticks never do. The server
        /// KeepAlive call runs on every tick.
        /// </summary>
        private void OnPreviewHeartbeat(object sender, EventArgs e)
        {
            DateTime now = DateTime.UtcNow;
            bool longGap = _lastPreviewHeartbeatUtc != DateTime.MinValue &&
                           (now - _lastPreviewHeartbeatUtc).TotalMinutes > 5;

            _lastPreviewHeartbeatUtc = now;

            try
            {
                Components.ConnectServerManager?.ServerInstance?.KeepAlive();

                if (longGap && PreviewIsEnabled && !IsBlankPreviewUri(PreviewURI) && webView?.CoreWebView2 != null)
                {
                    webView.CoreWebView2.Reload();
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Live Preview heartbeat failed: " + ex.Message);
                Logger.LogText("Live Preview heartbeat failed: " + ex);
            }
        }

        /// <summary>
        /// Forced recoveries reset the counter to 1, so the limit never blocks them. Unforced ones
        /// within two seconds of the previous recovery count up: crashes at 0.0, 0.5, 1.0 and 1.5
        /// seconds count 1 to 4, and the fourth only posts an error. The timestamp is updated even
        /// then, so crashes that keep arriving within two seconds stay blocked.
        /// </summary>
        private async Task RecoverWebViewAsync(string reason, bool force = false)
        {
            if (_isRecoveringWebView)
                return;

            if (_isInitializingWebView)
                return;

            DateTime now = DateTime.UtcNow;

            if (force)
            {
                _webViewRecoveryAttempts = 1;
            }
            else if ((now - _lastWebViewRecoveryUtc).TotalSeconds < 2)
            {
                _webViewRecoveryAttempts++;
            }
            else
            {
                _webViewRecoveryAttempts = 1;
            }

            _lastWebViewRecoveryUtc = now;

            if (_webViewRecoveryAttempts > 3)
            {
                AddErrorNotification(new ErrorNotification(
                    "error",
                    "Live Preview WebView2 recovery was stopped after repeated renderer failures. Last failure: " + reason,
                    "WebView2"
                ));

                return;
            }

            TracePreview("recovery starting reason=" + reason);
            _isRecoveringWebView = true;

            try
            {
                // Captured before the swap, so the new control can be pointed back at the same
                // page.
                Uri source = PreviewURI ?? new Uri("about:blank");

                // Swap in a brand-new WebView2 instance instead of re-initializing the old
                // one in place, since EnsureCoreWebView2Async is one-shot per instance.
                Border webViewContainer = webView?.Parent as Border;
                // The new control is shown only if the old one sat directly in a Border, but the
                // field is reassigned either way, so all later code targets the new instance.
                WebView2 deadWebView = webView;
                WebView2 freshWebView = new WebView2 { ClipToBounds = true };
                ScrollViewer.SetCanContentScroll(freshWebView, true);
                ScrollViewer.SetHorizontalScrollBarVisibility(freshWebView, ScrollBarVisibility.Auto);
                if (webViewContainer != null)
                {
                    webViewContainer.Child = freshWebView;
                }

                webView = freshWebView;

                // Disposing the HwndHost releases the old native browser window; a failure there
                // is only logged so recovery goes on.
                try { (deadWebView as System.Windows.Interop.HwndHost)?.Dispose(); }
                catch (Exception disposeEx) { Console.WriteLine("WebView2 dispose during recovery failed: " + disposeEx.Message); }

                await InitializeWebViewControlAsync(webView);

                // Initialization already assigns PreviewURI on success; this reapplies the URI
                // captured before the swap.
                if (_isWebViewReady)
                {
                    webView.Source = source;
                }

                // The failure flag is cleared and the recovered warning is posted after any
                // initialization that didn't throw.
                _hasWebViewProcessFailure = false;

                AddErrorNotification(new ErrorNotification(
                    "warning",
                    "Live Preview WebView2 recovered from " + reason + ".",
                    "WebView2"
                ));
            }
            catch (Exception ex)
            {
                AddErrorNotification(new ErrorNotification(
                    "error",
                    "Live Preview WebView2 recovery failed: " + ex.Message,
                    "WebView2"
                ));
            }
            finally
            {
                _isRecoveringWebView = false;
            }
        }

        /// <summary>
        /// Only confirm dialogs are accepted. Alerts and prompts are recorded but not accepted, so
        /// the page sees them as dismissed. Each dialog is added to the list the notification
        /// button shows.
        /// </summary>
        private void CustomScriptDialogOpening(object sender, CoreWebView2ScriptDialogOpeningEventArgs e)
        {
            // alert, confirm, or prompt dialogs should be updated to UI
            if (e.Kind == CoreWebView2ScriptDialogKind.Confirm) // confirm dialogs are auto-accepted
            {
                e.Accept(); // press "OK"
                DialogNotifications.Add(new DialogNotification(e.Kind.ToString(), e.Message + " (Auto-accepted)"));
            }
            else
            {
                DialogNotifications.Add(new DialogNotification(e.Kind.ToString(), e.Message));
            }

            // Add on the collection doesn't notify the computed flag, so both are raised here to
            // update bound indicators.
            NotifyPropertyChanged(nameof(DialogNotifications));
            NotifyPropertyChanged(nameof(HasDialogNotification));
        }

        /// <summary>
        /// A size created without an ID gets a new GUID, so such a size never matches a saved
        /// selection after a reload.
        /// </summary>
        public class BrowserSize
        {
            public string Name { get; set; }
            public string ID { get; set; }
            public int Width { get; set; }
            public int Height { get; set; }

            public BrowserSize(string name, int width, int height, string id = null)
            {
                Name = name;
                Width = width;
                Height = height;
                ID = id ?? Guid.NewGuid().ToString();
            }
        }

        /// <summary>
        /// Type holds the name of the script dialog kind (alert, confirm, prompt or beforeunload)
        /// that produced the message.
        /// </summary>
        public class DialogNotification
        {
            public string Type { get; set; }
            public string Message { get; set; }

            public DialogNotification(string type, string message)
            {
                Type = type;
                Message = message;
            }
        }

        /// <summary>
        /// Re-reads the project properties and lesson from StateData and clears the registration so
        /// it is made again. It asks the server to reload its database and set the active lesson,
        /// passing an empty ID when there is no lesson and only logging server errors. The URI is
        /// then rebuilt at once, without debouncing, when both values exist.
        /// </summary>
        public void Reset()
        {
            _connectApp = null;

            _projectProps = StateData.ProjectProps;
            _lesson = StateData.Lesson;

            try
            {
                Components.ConnectServerManager.ServerInstance?.ReloadDatabase();
                Components.ConnectServerManager.ServerInstance?.SetActiveLesson(
                    _lesson?.LessonID ?? string.Empty,
                    Components.ConnectServerManager.PreviewStoryboardID);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Live Preview server reload failed: " + ex.Message);
            }

            if (_projectProps != null && _lesson != null)
            {
                UpdatePreview(_projectProps, _lesson);
            }
        }

        private void OnLivePreviewLoaded(object sender, RoutedEventArgs e)
        {
            // Loading the settings also assigns PreviewIsEnabled, which writes the flag back and,
            // when true, queues an update and reloads.
            LoadBrowserSettings();
        }

        private void OnEditBrowserStyles(object sender, RoutedEventArgs e)
        {
            BrowserSizeEditor dlg = new BrowserSizeEditor();
            dlg.Owner = Window.GetWindow(this);
            dlg.ShowDialog();
            // Reloads the sizes after the modal editor closes, so edits show up and the saved
            // selection is matched again by ID.
            LoadBrowserSettings();
        }

        /// <summary>
        /// The event parameters carry an entry object. Newtonsoft binds its level, text and url
        /// fields to ErrorNotification's constructor parameters by name. Entries that aren't
        /// errors, and entries whose URL mentions a favicon, are dropped; malformed JSON is only
        /// logged.
        /// </summary>
        private void OnConsoleMessage(object sender, CoreWebView2DevToolsProtocolEventReceivedEventArgs e)
        {
            try
            {
                dynamic jsonBlob = JsonConvert.DeserializeObject<dynamic>(e.ParameterObjectAsJson);
                ErrorNotification newEntry = JsonConvert.DeserializeObject<ErrorNotification>(jsonBlob.entry.ToString());

                    if (!string.Equals(newEntry?.Level, "error", StringComparison.OrdinalIgnoreCase))
                        return;

                    string newEntryUrl = newEntry.Url ?? string.Empty;
                    if (newEntryUrl.IndexOf("favicon", StringComparison.OrdinalIgnoreCase) >= 0)
                        return;

                // Queued at Background priority on the application dispatcher, where the bound
                // collection is changed.
                Application.Current.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() =>
                {
                    AddErrorNotification(newEntry);
                }));
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Logs the serialized entry first; if serialization fails, that is traced and the entry is
        /// still added and the count indicators refreshed.
        /// </summary>
        private void AddErrorNotification(ErrorNotification e)
        {
            try
            {
                TracePreview("notification=" + JsonConvert.SerializeObject(e));
            }
            catch (Exception ex) { TracePreview("notification logging failed: " + ex.Message); }
            ErrorNotifications.Add(e);
            NotifyPropertyChanged(nameof(ErrorNotifications));
            NotifyPropertyChanged(nameof(ErrorNotificationCount));
            NotifyPropertyChanged(nameof(HasErrorNotification));
        }

        /// <summary>
        /// Also used as the target type when deserializing DevTools log entries, which is why the
        /// property names match that entry's fields.
        /// </summary>
        public class ErrorNotification
        {
            public string Level { get; set; } = string.Empty;
            public string Text { get; set; } = string.Empty;
            public string Url { get; set; } = string.Empty;

            public ErrorNotification(string level, string text, string url)
            {
                Level = level;
                Text = text;
                Url = url;
            }
        }

        private async void OnRefreshClick(object sender, RoutedEventArgs e)
        {
            TracePreview("REFRESH requested errors=" + ErrorNotifications.Count);
            // Takes a diagnostic snapshot before anything is cleared, so the trace shows the state
            // that led to the refresh.
            ProbePreview(null, EventArgs.Empty);
            try
            {
                ErrorNotifications.Clear();
                NotifyPropertyChanged(nameof(ErrorNotifications));
                NotifyPropertyChanged(nameof(ErrorNotificationCount));
                NotifyPropertyChanged(nameof(HasErrorNotification));

                // A control without a core, for example after failed setup, gets another
                // initialization attempt; otherwise the page is reloaded.
                if (webView?.CoreWebView2 == null)
                {
                    await InitializeWebViewControlAsync(webView);
                }
                else
                {
                    webView.CoreWebView2.Reload();
                }
                TracePreview("REFRESH dispatched");
            }
            catch (Exception refreshEx)
            {
                TracePreview("REFRESH failed: " + refreshEx.ToString());
                Console.WriteLine(refreshEx.ToString());
            }
            // Dialog notifications are cleared whether or not the refresh succeeded.
            DialogNotifications.Clear();
            NotifyPropertyChanged(nameof(DialogNotifications));
            NotifyPropertyChanged(nameof(HasDialogNotification));
        }

        private void OnDialogNotificationClick(object sender, RoutedEventArgs e)
        {
            // Shows the dialog messages modally and clears them once the dialog closes.
            PreivewNotificationsDialog dlg = new PreivewNotificationsDialog(_dialogNotifications);
            dlg.ShowDialog();
            DialogNotifications.Clear();
            NotifyPropertyChanged(nameof(DialogNotifications));
            NotifyPropertyChanged(nameof(HasDialogNotification));
        }

        private void OnErrorNotificationClick(object sender, RoutedEventArgs e)
        {
            PreivewNotificationsDialog dlg = new PreivewNotificationsDialog(_errorNotifications);
            dlg.ShowDialog();
            ErrorNotifications.Clear();
            NotifyPropertyChanged(nameof(ErrorNotifications));
            NotifyPropertyChanged(nameof(ErrorNotificationCount));
            NotifyPropertyChanged(nameof(HasErrorNotification));
        }

        /// <summary>
        /// Stores the chosen size under the SelectedBrowserSize key in the settings XML and leaves
        /// the rest of the settings untouched. LoadBrowserSettings detaches this handler while it
        /// repopulates the list, so rebuilding doesn't write a selection back.
        /// </summary>
        private void OnSelectedBrowserSizeChanged(object sender, SelectionChangedEventArgs e)
        {
            if (e.AddedItems.Count < 1)
                return;

            BrowserSize size = (BrowserSize)e.AddedItems[0];
            PersistedPropertiesCollection bs = PersistedPropertiesCollection.FromXml(Properties.Settings.Default.BrowserSettings);
            PersistedPropertiesCollection selectedProps = new PersistedPropertiesCollection("SelectedBrowserSize");
            selectedProps.SetString("Name", size.Name);
            selectedProps.SetInt("Width", size.Width);
            selectedProps.SetInt("Height", size.Height);
            // Sizes always carry an ID from their constructor; this fallback only matters if the
            // ID was set to null afterwards.
            selectedProps.SetString("ID", size.ID ?? Guid.NewGuid().ToString());
            bs.SetPPC("SelectedBrowserSize", selectedProps);
            Properties.Settings.Default.BrowserSettings = bs.ToXmlString();
            CurrentBrowserSize = size;
        }

        /// <summary>
        /// Writes the flag into the settings XML without changing PreviewIsEnabled itself. When it
        /// is true, it also queues an update and reloads; a missing control or core throws there,
        /// and that is only logged.
        /// </summary>
        private void UpdatePreviewEnabled(bool isEnabled)
        {
            PersistedPropertiesCollection bs = PersistedPropertiesCollection.FromXml(Properties.Settings.Default.BrowserSettings);
            if (isEnabled)
            {
                bs.SetBoolean("PreviewIsEnabled", true);

                try
                {
                    UpdatePreview();
                    webView.CoreWebView2?.Reload();
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                }
            }
            else
            {
                bs.SetBoolean("PreviewIsEnabled", false);
            }

            Properties.Settings.Default.BrowserSettings = bs.ToXmlString();
        }

        /// <summary>
        /// Cancels pending updates, then treats the lesson as changed only when there was a
        /// previous non-blank ID that differs without regard to case. For example, empty to L1 is
        /// not a change, L1 to l1 is not a change, and L1 to L2 is, giving a forced recovery 150 ms
        /// after the URI update is queued.
        /// </summary>
        private void SetLesson()
        {
            CancelPendingPreview("lesson changed");
            string previousLessonID = _lastPreviewLessonID ?? string.Empty;
            _lesson = Lesson;

            string currentLessonID = _lesson?.LessonID ?? string.Empty;
            bool lessonChanged = !string.IsNullOrWhiteSpace(previousLessonID) &&
                                 !string.Equals(previousLessonID, currentLessonID, StringComparison.OrdinalIgnoreCase);

            // A null lesson stores an empty ID here, so the next lesson assigned isn't counted as
            // a change.
            _lastPreviewLessonID = currentLessonID;

            if (_projectProps != null && _lesson != null)
            {
                UpdatePreview();

                // A pending process failure forces recovery even when the lesson is the same, so a
                // crashed renderer is replaced before the new lesson shows.
                if (lessonChanged || _hasWebViewProcessFailure)
                {
                    Dispatcher.BeginInvoke(new Action(async () =>
                    {
                        await Task.Delay(150);
                        await RecoverWebViewAsync(lessonChanged
                            ? "Lesson changed"
                            : "Lesson changed after WebView2 failure", true);
                    }));
                }
            }
        }

        /// <summary>
        /// Drops the whole preview context, including the registration, properties, lesson and last
        /// lesson ID, and blanks the page. It then marks a failure and forces a recovery, so the
        /// next database starts in a fresh WebView2 control.
        /// </summary>
        private void SetDatabase()
        {
            CancelPendingPreview("database changed");
            _connectApp = null;
            _projectProps = null;
            _lesson = null;
            _lastPreviewLessonID = string.Empty;
            PreviewURI = new Uri("about:blank");
            _hasWebViewProcessFailure = true;

            Dispatcher.BeginInvoke(new Action(async () =>
            {
                await RecoverWebViewAsync("Database changed", true);
            }));
        }

        /// <summary>
        /// Adopts the new properties and clears the registration, because the viewer path and
        /// preview support come from these properties.
        /// </summary>
        private void SetProjectProps()
        {
            CancelPendingPreview("project properties changed");
            _projectProps = ProjectProps;
            _connectApp = null;
            if (_lesson != null && _projectProps != null)
                UpdatePreview();
        }

        private static void OnLessonChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
            => (d as LivePreviewViewer).SetLesson();

        private static void OnDatabaseChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
            => (d as LivePreviewViewer).SetDatabase();

        private static void OnProjectPropsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
            => (d as LivePreviewViewer).SetProjectProps();

        private void UpdatePreview(PersistedPropertiesCollection props, Lesson lesson)
        {
            if (!IsLoaded || !PreviewIsEnabled || props == null || lesson == null || !ReferenceEquals(props, _projectProps) || !ReferenceEquals(lesson, _lesson)) { TracePreview("update skipped: unavailable or stale preview context"); return; }
            ConnectServerManager csm = Components.ConnectServerManager;
            if (csm == null || csm.ServerInstance == null) { TracePreview("update skipped: preview server unavailable"); return; }

            if (_connectApp == null)
            {
                // A missing General section falls back to empty properties, which gives
                // SupportsPreview false and an empty viewer path.
                PersistedPropertiesCollection generalProps = props.GetPPC("General", new PersistedPropertiesCollection("properties"))
                    ?? new PersistedPropertiesCollection("properties");
                bool supportsPreview = generalProps.GetBoolean("SupportsPreview", false);
                string viewerPath = generalProps.GetString("ViewerPath", "");

                // Persists whether this project can preview at all, meaning the support flag or a
                // viewer path. When it can, this also queues another update that skips this block,
                // since a registration exists by then, and only rebuilds the URI.
                UpdatePreviewEnabled(supportsPreview || !string.IsNullOrWhiteSpace(viewerPath));

                if (!PreviewIsEnabled)
                    return;

                PersistedPropertiesCollection cAppProps = new PersistedPropertiesCollection("properties");
                cAppProps.SetString("ApplicationID", "$LIVE_PREVIEW");
                cAppProps.SetInt("ApplicationType", 3);
                cAppProps.SetString("ApplicationFilename", viewerPath);
                _connectApp = csm.AddApplication(cAppProps);
                // If the server refuses the registration, nothing changes and the next update
                // tries again, because the field is still null.
                if (_connectApp == null) return;
            }

            ConnectServer iserver = csm.ServerInstance;
            if (iserver == null) { TracePreview("update skipped: preview server stopped"); return; }
            int port = iserver.Port;

            // An empty filename, or one with no file name part such as a path ending in a
            // separator, blanks the preview instead of building a URL.
            if (string.IsNullOrEmpty(_connectApp.ApplicationFilename) || string.IsNullOrEmpty(Path.GetFileName(_connectApp.ApplicationFilename)))
            {
                PreviewURI = new Uri("about:blank");
                return;
            }

            string exeName = Path.GetFileName(_connectApp.ApplicationFilename);
            try
            {
                var builder = new UriBuilder(string.Format("http://localhost:{0}/{1}/{2}",
                    port, _connectApp.ApplicationID, exeName));
                // If building the URL throws, the exception is logged and the previous URI stays
                // in place.
                PreviewURI = builder.Uri ?? new Uri("about:blank");
            }
            catch (Exception e) { Console.WriteLine(e.ToString()); }
        }

        /// <summary>
        /// Captures the current context and generation, then debounces at ApplicationIdle priority.
        /// The callback drops itself if a cancel happened in between, and the inner method checks
        /// again that the captured context is still the current one.
        /// </summary>
        private void UpdatePreview()
        {
            if (!IsLoaded || !PreviewIsEnabled || _projectProps == null || _lesson == null)
                return;

            PersistedPropertiesCollection props = _projectProps;
            Lesson lesson = _lesson;
            int generation = _previewUpdateGeneration;
            _debounceTimer.Debounce(100, p =>
            {
                if (generation != _previewUpdateGeneration) { TracePreview("pending update discarded: context changed"); return; }
                UpdatePreview(props, lesson);
            }, priority: DispatcherPriority.ApplicationIdle);
        }

        /// <summary>
        /// Bumping the generation invalidates callbacks that were already captured, and Cancel
        /// removes the queued one; doing both covers a callback that is already about to run.
        /// </summary>
        private void CancelPendingPreview(string reason)
        {
            _previewUpdateGeneration++;
            _debounceTimer.Cancel();
            TracePreview("pending update canceled: " + reason);
        }

        /// <summary>
        /// Does nothing when no settings have been saved, leaving the list as it is. Otherwise it
        /// rebuilds the list with the responsive size first, followed by each saved size, and makes
        /// the size whose ID matches the saved selection current. Saved sizes without an ID all get
        /// the same fallback ID, so the last of them wins a match.
        /// </summary>
        private void LoadBrowserSettings()
        {
            if (!string.IsNullOrWhiteSpace(Properties.Settings.Default.BrowserSettings))
            {
                PersistedPropertiesCollection bs = PersistedPropertiesCollection.FromXml(Properties.Settings.Default.BrowserSettings);
                PersistedPropertiesCollection selectedProps = bs.GetPPC("SelectedBrowserSize", null);
                ChildElementCollection browserCEC = bs.GetCEC("BrowserSizes", new ChildElementCollection("children"));
                // Assigning the property runs its setter, which writes the flag back and, when
                // true, queues an update and reloads.
                PreviewIsEnabled = bs.GetBoolean("PreviewIsEnabled", true);

                cbBrowserSizesList.SelectionChanged -= OnSelectedBrowserSizeChanged;
                BrowserSizes.Clear();
                CurrentBrowserSize = DEFAULT_BROWSER_SIZE;
                BrowserSizes.Add(CurrentBrowserSize);
                foreach (ChildElement entry in browserCEC)
                {
                    BrowserSize br = new BrowserSize(
                        entry.GetString("Name", ""),
                        entry.GetInt("Width", 0),
                        entry.GetInt("Height", 0),
                        entry.GetString("ID", "123")
                    );
                    BrowserSizes.Add(br);
                    if (selectedProps != null)
                    {
                        if (selectedProps.GetString("ID", "") == br.ID)
                            CurrentBrowserSize = br;
                    }
                }
                cbBrowserSizesList.SelectionChanged += OnSelectedBrowserSizeChanged;
            }
        }

        /// <summary>
        /// Copies WebView2 menu items into a WPF ItemsControl and recurses into submenus using the
        /// MenuItem as the container. Labels turn '&amp;' into '_' because WPF marks access keys
        /// with an underscore. Each clickable item's handler captures its own loop item and sets
        /// that item's command id on the request.
        /// </summary>
        private void PopulateContextMenu(CoreWebView2ContextMenuRequestedEventArgs args, IList<CoreWebView2ContextMenuItem> menuList, System.Windows.Controls.ItemsControl cm)
        {
            for (int i = 0; i < menuList.Count; i++)
            {
                CoreWebView2ContextMenuItem thisItem = menuList[i];

                // Names are compared in lower case; matching entries (navigation, save, share,
                // capture and other) are left out of the menu.
                if (thisItem.Name.ToLower() == "back"
                   || thisItem.Name.ToLower() == "forward"
                   || thisItem.Name.ToLower() == "other"
                   || thisItem.Name.ToLower() == "saveas"
                   || thisItem.Name.ToLower() == "share"
                   || thisItem.Name.ToLower() == "webcapture")
                    continue;

                if (thisItem.Kind == CoreWebView2ContextMenuItemKind.Separator)
                {
                    Separator sep = new Separator();
                    cm.Items.Add(sep);
                }
                else
                {
                    MenuItem mi = new MenuItem();
                    mi.Header = thisItem.Label.Replace('&', '_');
                    mi.InputGestureText = thisItem.ShortcutKeyDescription;
                    mi.IsEnabled = thisItem.IsEnabled;
                    if (thisItem.Kind == CoreWebView2ContextMenuItemKind.Submenu)
                    {
                        PopulateContextMenu(args, thisItem.Children, mi);
                    }
                    else
                    {
                        // Radio and checkbox items both become checkable WPF items showing their
                        // current checked state.
                        if (thisItem.Kind == CoreWebView2ContextMenuItemKind.Radio || thisItem.Kind == CoreWebView2ContextMenuItemKind.CheckBox)
                        {
                            mi.IsCheckable = true;
                            mi.IsChecked = thisItem.IsChecked;
                        }

                        mi.Click += (s, ex) =>
                        {
                            args.SelectedCommandId = thisItem.CommandId;
                        };
                    }

                    cm.Items.Add(mi);
                }
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged for the named property; properties computed from the collections
        /// depend on explicit calls to this after each change.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
    }
}
