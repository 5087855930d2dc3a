/*
 * Hosts the AI assistant tabs, a side panel that holds either the research view or the Graphic
 * Factory, and a separate storyboard template window. It reacts to the global StateData events for
 * storyboard, lesson, database and lock changes. On each one it cancels the matching lanes on
 * AiOperationHub, resets the assistants concerned and re-initializes the assistant of the selected
 * tab. The first Loaded event connects through AiAuth, loads the model list and starts watching
 * the reference library. All assistants share one cancellation token, which is replaced rather
 * than reused after each cancel. Shutdown must be called to unhook the static StateData events and
 * to cancel outstanding work.
 */
using ImpressionScribe.AI.OpenAI;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using ImpressionScribe.Properties;
using Impression.Components;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using Impression;
using OpenAI;
using Storyboard = Impression.Persistence.Storyboard;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Interaction logic for SmartContentAssistant.xaml
    /// </summary>
    public partial class SmartContentAssistant : UserControl, INotifyPropertyChanged
    {

        #region Events and properties

        /// <summary>
        /// Raised with this control as the sender, so listeners never see the lesson assistant
        /// itself.
        /// </summary>
        public event StoryboardUpdatedEventHandler StoryboardUpdated;        // Re-raised from LessonAssistant
        /// <summary>
        /// Forwards data changes from the lesson, storyboard and content assistants and from the
        /// Graphic Factory, keeping the sender of the original event.
        /// </summary>
        public event DataChangedEventHandler DataChanged;
        public EventHandler<Storyboard> StoryboardChanged;

        /// <summary>
        /// Set by OnMainTabSelectionChanged; NotifyTabDataChangedAsync does nothing while it is
        /// null.
        /// </summary>
        public TabItem SelectedTab { get; set; }

        #endregion

        #region Fields and properties

        OpenAIClient _sharedOpenAiClient = null;  // built by AiAuth from the saved account
        IAiSession _sharedSession = null;  // provider-neutral session shared by dock-panel features
        private string _apiKey = string.Empty;
        /// <summary>
        /// Non-null only while the template window is open, because its Closed handler resets this
        /// field; a second click then activates the existing window instead of opening another.
        /// </summary>
        private StoryboardTemplateAssistant _storyboardTemplateAssistantWindow;
        /// <summary>
        /// Created on first use by ToggleGraphicFactory and kept while hidden, so a running
        /// generation survives closing the side panel; it is replaced only when the session changes
        /// and it is idle.
        /// </summary>
        private GraphicFactoryPanel _graphicFactory;
        /// <summary>
        /// Replaced as a whole list, never changed in place, so the binding through the
        /// UploadedFiles setter sees every change.
        /// </summary>
        private List<UploadedAssistantFile> _uploadedFiles = new List<UploadedAssistantFile>();
        /// <summary>
        /// Holds the x:Name of the selected TabItem; the switch statements compare it with literal
        /// tab names, so renaming a tab in XAML silently disables its case.
        /// </summary>
        private string _selectedTabName = string.Empty;
        /// <summary>
        /// SBID of the last storyboard handled; OnStoryboardChanged ignores any event whose
        /// storyboard has this same SBID.
        /// </summary>
        private string _currentSBID = string.Empty;

        /// <summary>
        /// One source whose token is shared by every assistant; after a cancel it is disposed and
        /// replaced, because a cancelled CancellationTokenSource cannot be reset.
        /// </summary>
        private CancellationTokenSource _cts = new CancellationTokenSource();
        /// <summary>
        /// Kept apart from _cts so that cancel buttons in the tabs do not stop the template
        /// window's work.
        /// </summary>
        private CancellationTokenSource _templateCts;
        /// <summary>
        /// Disposed in Shutdown; its providers are wired by WatchReferenceLibrary.
        /// </summary>
        private readonly ReferenceLibraryConnection _referenceLibrary = new ReferenceLibraryConnection();
        /// <summary>
        /// Read through a getter lambda handed to Watch, so OnDatabaseChanged can repoint the
        /// library without rewatching.
        /// </summary>
        private string _referenceProjectRoot;
        public ReferenceLibraryConnection ReferenceLibrary { get { return _referenceLibrary; } }
        /// <summary>
        /// Remembered side-panel widths in device-independent units, one per panel, updated by
        /// RememberSidePanelWidth each time the panel is shown or hidden.
        /// </summary>
        private double _graphicFactoryWidth = 470;
        private double _researchWidth = 420;

        /// <summary>
        /// Backing field of Connected; assigning it directly skips both change notifications.
        /// </summary>
        public bool _connected = false;
        /// <summary>
        /// WPF raises Loaded again when the control re-enters the visual tree, so this flag limits
        /// connection setup to the first load.
        /// </summary>
        private bool _initialized = false;
        /// <summary>
        /// Makes a second Shutdown call return at once.
        /// </summary>
        private bool _shutDown = false;

        #endregion

        #region constructors

        /// <summary>
        /// Subscribes to static StateData events, which keep this control reachable until Shutdown
        /// removes the handlers. The lesson and storyboard assistants are null-checked, but the
        /// content assistant is used directly.
        /// </summary>
        public SmartContentAssistant()
        {
            this.InitializeComponent();

            // Lets XAML bind to Connected, UploadedFiles, the panel flags and the other properties
            // of this control without a separate view model.
            this.DataContext = this;

            StateData.StoryboardChanged += OnStoryboardChanged;
            StateData.LessonReplaced += OnLessonReplaced;
            StateData.DatabaseChanged += OnDatabaseChanged;
            StateData.LessonLockChanged += OnLessonEditabilityChanged;
            // Applies the current lock state once now, since no LessonLockChanged event may arrive
            // before the user sees the control.
            OnLessonEditabilityChanged(this, EventArgs.Empty);

            if (_lessonAssistant != null)
            {
                _lessonAssistant.CancelRequested += LessonAssistant_CancelRequested;
                _lessonAssistant.DataChanged += OnLessonDataChanged;
                _lessonAssistant.StoryboardUpdated += LessonAssistant_StoryboardUpdated;
            }

            if (_storyboardAssistant != null)
            {
                _storyboardAssistant.CancelRequested += StoryboardAssistant_CancelRequested;
                _storyboardAssistant.DataChanged += OnStoryboardDataChanged;
            }

            // Content-assistant changes go through the same forwarder as storyboard changes.
            _contentAssistant.DataChanged += OnStoryboardDataChanged;
        }
        #endregion

        #region Properties

        /// <summary>
        /// API Key
        /// </summary>
        public string ApiKey
        {
            get { return _apiKey; }
            set { _apiKey = value; }
        }

        /// <summary>
        /// Connected
        /// </summary>
        public bool Connected
        {
            get { return _connected; }
            // Also raises CanUseStoryboardTemplateAssistant, because that value is derived from
            // Connected and would otherwise show stale in bindings.
            set
            {
                _connected = value;
                this.NotifyPropertyChanged("Connected");
                this.NotifyPropertyChanged("CanUseStoryboardTemplateAssistant");
            }
        }

        /// <summary>
        /// True only when connected and the open database grants Administrator rights. With no
        /// database the null-conditional gives null, and null == true is false; any exception from
        /// the rights check also yields false.
        /// </summary>
        public bool CanUseStoryboardTemplateAssistant
        {
            get
            {
                try
                {
                    return Connected &&
                           StateData.Database?.HasAccessRights(DatabaseAccessRights.Administrator) == true;
                }
                catch
                {
                    return false;
                }
            }
        }



        /// <summary>
        /// The provider account's root client for features that still consume the raw OpenAI SDK.
        /// </summary>
        public global::OpenAI.OpenAIClient SharedOpenAiClient
        {
            get { return _sharedOpenAiClient; }
            set
            {
                _sharedOpenAiClient = value;
                NotifyPropertyChanged("SharedClient");
            }
        }

        /// <summary>
        /// Provider-neutral session shared between the dock-panel features.
        /// </summary>
        public IAiSession SharedSession
        {
            get { return _sharedSession; }
            set
            {
                // Assigning the same instance again returns here, so existing lesson and
                // storyboard conversations survive a redundant set.
                if (ReferenceEquals(_sharedSession, value)) return;

                // An open AI window can hold a reference to the session it was built
                // with, even after the user changes account. Clear that conversation so
                // storyboard edits use the provider in the toolbar, not a stale one.
                _sharedSession = value;
                _lessonAssistant?.Reset();
                _storyboardAssistant?.Reset();
                NotifyPropertyChanged("SharedSession");
            }
        }

        /// <summary>
        /// Uploaded files
        /// </summary>
        public List<UploadedAssistantFile> UploadedFiles
        {
            get { return _uploadedFiles; }
            set
            {
                _uploadedFiles = value;
                NotifyPropertyChanged("UploadedFiles");
            }
        }

        /// <summary>
        /// Reasoning levels shown in the routing settings.
        /// </summary>
        public IReadOnlyList<ReasoningOption> ReasoningOptions => AiReasoningOptions.All;

        /// <summary>
        /// Enables the assistant only while the lesson is editable. When the lesson becomes
        /// read-only, all running AI work is cancelled and the template assistant is closed.
        /// </summary>
        void OnLessonEditabilityChanged(object sender, EventArgs e)
        {
            // LessonLockChanged may arrive on another thread; Dispatcher.Invoke blocks the caller
            // until the UI-thread call finishes, so cancellation is done before the raiser
            // continues.
            if (!Dispatcher.CheckAccess()) { Dispatcher.Invoke(() => OnLessonEditabilityChanged(sender, e)); return; }
            IsEnabled = StateData.LessonIsEditable;
            if (!IsEnabled)
            {
                // Order is hub lanes first, then the Graphic Factory, the shared token and the
                // template token, and finally the window, so nothing still running is left on a
                // window that has gone.
                AiOperationHub.Instance.CancelAll();
                _graphicFactory?.CancelGeneration();
                CancelAndRefreshTokens();
                // Cancel throws ObjectDisposedException on a disposed source; that and any
                // callback exception are swallowed so the window still closes.
                try { _templateCts?.Cancel(); } catch { }
                _storyboardTemplateAssistantWindow?.Close();
            }
            // The panel's enabled state is mirrored by hand whenever the lock changes, both when
            // locking and when unlocking.
            if (_graphicFactory != null) _graphicFactory.IsEnabled = IsEnabled;
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Runs as an async void event handler. It returns early with no storyboard or with the
        /// same SBID, so switching from storyboard A to B cancels work once, and another event for
        /// B does nothing.
        /// </summary>
        async void OnStoryboardChanged(object sender, EventArgs e)
        {
            if (StateData.Storyboard == null)
                return;

            if (_currentSBID == StateData.Storyboard.SBID)
                return;

            // Every lane except "lesson" is cancelled, since lesson-level work does not depend on
            // which storyboard is open.
            AiOperationHub.Instance.CancelLane("storyboard");
            AiOperationHub.Instance.CancelLane("content:text");
            AiOperationHub.Instance.CancelLane("content:graphic");
            AiOperationHub.Instance.CancelLane("content:audio:tts");
            AiOperationHub.Instance.CancelLane("content:captions:audio");
            AiOperationHub.Instance.CancelLane("content:captions:video");

            // The conversation is flushed before _currentSBID moves, so nothing from the old
            // storyboard carries into the new one.
            _storyboardAssistant?.FlushConversation();
            _currentSBID = StateData.Storyboard.SBID;
            await UpdateAfterStoryboardChangeAsync();
        }
        private async Task UpdateAfterStoryboardChangeAsync()
        {
            if (!Dispatcher.CheckAccess()) { await Dispatcher.InvokeAsync(async () => { await UpdateAfterStoryboardChangeAsync(); }); return; }  // marshal to UI thread
            _busyIndicator.BusyContent = "Updating after storyboard change.  One moment please...";
            _busyIndicator.IsBusy = true;
            // The finally block restores the busy indicator and its default text even if the
            // storyboard assistant throws.
            try { await _storyboardAssistant.OnStoryboardChanged(); }
            finally { _busyIndicator.IsBusy = false; _busyIndicator.BusyContent = "Please wait..."; }
        }

        /// <summary>
        /// Runs on every lesson replacement. The assistants are reset only when a lesson actually
        /// loaded, but all seven lanes are cancelled either way.
        /// </summary>
        async void OnLessonReplaced(object sender, EventArgs e)
        {
            //  If the lesson was loaded successfully, start a new conversation
            //   and then notify the AI that it is to take note of the lesson
            if (StateData.Lesson != null)
            {
                _lessonAssistant.Reset();
                _grammarAssistant.Reset(false);
                _storyboardAssistant.OnLessonChanged(StateData.Lesson.LessonID);  //  Load the storyboards for this lesson
            }
            // Cancelling comes after the resets, so a request begun by the old conversation cannot
            // finish into the new one.
            AiOperationHub.Instance.CancelLane("lesson");
            AiOperationHub.Instance.CancelLane("storyboard");
            AiOperationHub.Instance.CancelLane("content:text");
            AiOperationHub.Instance.CancelLane("content:graphic");
            AiOperationHub.Instance.CancelLane("content:audio:tts");
            AiOperationHub.Instance.CancelLane("content:captions:audio");
            AiOperationHub.Instance.CancelLane("content:captions:video");
            _busyIndicator.BusyContent = "Updating after lesson change.  One moment please.";
            _busyIndicator.IsBusy = true;
            // NotifyTabDataChangedAsync catches its own exceptions, so the busy indicator below is
            // always cleared.
            await NotifyTabDataChangedAsync();
            _busyIndicator.IsBusy = false;
            _busyIndicator.BusyContent = "Please wait...";
        }

        /// <summary>
        /// Does nothing until a session exists. The model is chosen once: the first entry of
        /// SessionModelList, or the session default when that list is empty. The provider lambdas
        /// check the live SharedSession, so they return null once it is cleared, but they keep
        /// using the model chosen here.
        /// </summary>
        private void WatchReferenceLibrary()
        {
            var session = SharedSession;
            if (session == null)
            {
                return;
            }

            var model = SessionModelList.Models.FirstOrDefault() ?? session.DefaultModelOrDeployment;
            _referenceProjectRoot = ReferenceLibraryEngine.ProjectRootOf(StateData.Database);
            _referenceLibrary.JudgeProvider = () => SharedSession == null ? null : new ExcerptJudge(SharedSession, model);
            _referenceLibrary.ImageGroundingProvider = () => SharedSession == null ? null : new ImageReferenceGrounding(SharedSession, model);
            // The embedding factory yields a model only for an OpenAiSession; other providers get
            // null and so no embeddings.
            _referenceLibrary.Watch(
                () => ReferenceLibraryConnection.IdentityOf(StateData.Database),
                () => SharedSession == null ? null : new OpenAiFigureVisionModel(SharedSession, model),
                () => SharedSession is OpenAiSession openAiSession
                    ? new OpenAiTextEmbeddingModel(openAiSession, "text-embedding-3-large")
                    : null,
                typeof(SmartContentAssistant).Assembly.GetName().Version?.ToString(),
                () => _referenceProjectRoot);
        }

        /// <summary>
        /// The project root is updated before Refresh, so the getter given to Watch already returns
        /// the new database's root. Both assistants are reset and the shared token replaced,
        /// because their context came from the old database.
        /// </summary>
        async void OnDatabaseChanged(object sender, EventArgs e)
        {
            _referenceProjectRoot = ReferenceLibraryEngine.ProjectRootOf(StateData.Database);
            _referenceLibrary.Refresh();
            _storyboardAssistant.Reset();
            _lessonAssistant.Reset();
            CancelAndRefreshTokens();
            // Administrator rights are per database, so the template button's enabled state may
            // change here.
            NotifyPropertyChanged("CanUseStoryboardTemplateAssistant");
            await NotifyTabDataChangedAsync();
        }

        /// <summary>
        /// Each tab case cancels the lanes that belong to the other tabs. The content tab cancels
        /// only the lesson and storyboard lanes and leaves the content lanes running. Afterwards,
        /// NotifyTabDataChangedAsync initializes the storyboard or lesson assistant when one of
        /// those tabs is selected.
        /// </summary>
        async void OnMainTabSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            SelectedTab = AiAssistantTabs.SelectedItem as TabItem;
            _selectedTabName = SelectedTab?.Name ?? string.Empty;

            switch (_selectedTabName)
            {
                case "StoryboardAssistantTab":
                    AiOperationHub.Instance.CancelLane("lesson");
                    AiOperationHub.Instance.CancelLane("content:text");
                    AiOperationHub.Instance.CancelLane("content:graphic");
                    AiOperationHub.Instance.CancelLane("content:audio:tts");
                    AiOperationHub.Instance.CancelLane("content:captions:audio");
                    AiOperationHub.Instance.CancelLane("content:captions:video");
                    break;
                case "LessonAssistantTab":
                    AiOperationHub.Instance.CancelLane("storyboard");
                    AiOperationHub.Instance.CancelLane("content:text");
                    AiOperationHub.Instance.CancelLane("content:graphic");
                    AiOperationHub.Instance.CancelLane("content:audio:tts");
                    AiOperationHub.Instance.CancelLane("content:captions:audio");
                    AiOperationHub.Instance.CancelLane("content:captions:video");
                    break;
                case "ResearchAssistantTab":
                    // With no session yet, initialization waits for ClientReady; otherwise it runs
                    // now. Errors are shown in a message box instead of escaping the async void
                    // handler.
                    if(_researchAssistant.Session == null)
                    {
                        _researchAssistant.ClientReady += async (s,ev) =>
                        {
                            try
                            {
                                await _researchAssistant.InitializeAsssistantAsync();
                            }
                            catch (Exception ex)
                            {
                                  MessageBox.Show("An unexpected error occurred while initializing the Research Assistant:\n" + ex.Message, "Assistant Error", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        };
                    }
                    else
                    {
                        try
                        {
                            await _researchAssistant.InitializeAsssistantAsync();
                        }
                        catch (Exception ex)
                        {
                            MessageBox.Show("An unexpected error occurred while initializing the Research Assistant:\n" + ex.Message, "Assistant Error", MessageBoxButton.OK, MessageBoxImage.Error);
                        }
                    }
                    break;
                case "ContentAssistantTab":
                    AiOperationHub.Instance.CancelLane("lesson");
                    AiOperationHub.Instance.CancelLane("storyboard");
                    break;
            }

            await NotifyTabDataChangedAsync();
        }

        /// <summary>
        /// One-time setup: it opens the research panel, connects, hands out the shared token and
        /// records the current SBID, so the first StoryboardChanged for the already-open storyboard
        /// is skipped.
        /// </summary>
        async void OnAssistantLoaded(object sender, RoutedEventArgs e)
        {
            if (_initialized)
                return;

            _initialized = true;
            ShowSidePanel(_researchPanel, ref _researchWidth);

            await ReinitializeFromSelectedProviderAsync();
            // Runs whether or not the connection succeeded, so every assistant holds a live token
            // from the start.
            PushTokenToAssistants();
            _currentSBID = StateData.Storyboard?.SBID ?? "";
        }

        /// <summary>
        /// AiAuth.TryCreate reports setup problems through its out error, shown as information. The
        /// session is then cast straight to OpenAiSession, so any other session type raises
        /// InvalidCastException, which the catch below reports as an init error with Connected left
        /// false.
        /// </summary>
        async Task ReinitializeFromSelectedProviderAsync()
        {
            _busyIndicator.IsBusy = true;
            _busyIndicator.BusyContent = "Connecting to AI provider…";
            try
            {
                if (!AiAuth.TryCreate(out var session, out var error))
                {
                    Connected = false;
                    MessageBox.Show(error, "AI setup", MessageBoxButton.OK, MessageBoxImage.Information);
                    return;
                }

                // The SharedSession setter resets the lesson and storyboard conversations when
                // this is a new instance.
                SharedSession = session;
                var openAiSession = (OpenAiSession)session;
                SharedOpenAiClient = openAiSession.RootClient;
                // The model list must be loaded before WatchReferenceLibrary, which takes its
                // first entry as the model.
                await SessionModelList.InitializeAsync(SharedOpenAiClient, CancellationToken.None);
                Connected = true;
                WatchReferenceLibrary();
                await NotifyTabDataChangedAsync();
            }
            catch (Exception ex)
            {
                Connected = false;
                // The top-level exception is sometimes generic (e.g. "An error has occured.
                // See inner exception for details."). Append the inner message so
                // the author sees the real cause (auth failure, missing model permission, etc.).
                string msg = ex.Message ?? "Unknown error.";
                // For example, "An error has occured. See inner exception for details." with an
                // inner "401 Unauthorized" is shown with both messages, separated by a blank line.
                if (msg.IndexOf("See inner exception for details", StringComparison.OrdinalIgnoreCase) >= 0
                    && ex.InnerException != null)
                    msg = msg + Environment.NewLine + Environment.NewLine + "Inner exception: " + ex.InnerException.Message;
                MessageBox.Show("AI init error: " + msg, "AI Accounts", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                _busyIndicator.IsBusy = false;
                _busyIndicator.BusyContent = "Please wait...";
            }
        }

        // ── Cancellation helpers ─────────────────────────────────────────
        private void EnsureCts()
        {
            // Creates a new source only when none exists or the current one is cancelled, so
            // repeated calls hand out the same token.
            if (_cts == null || _cts.IsCancellationRequested)
            {
                _cts?.Dispose();
                _cts = new CancellationTokenSource();
            }
        }

        /// <summary>
        /// Every assistant gets the same token, so cancelling _cts stops work in all of them at
        /// once.
        /// </summary>
        private void PushTokenToAssistants()
        {
            EnsureCts();
            var token = _cts?.Token ?? CancellationToken.None;
            if (_lessonAssistant != null) _lessonAssistant.Token = token;
            if (_storyboardAssistant != null) _storyboardAssistant.Token = token;
            if (_grammarAssistant != null) _grammarAssistant.Token = token;
            if (_contentAssistant != null) _contentAssistant.Token = token;
            if (_researchAssistant != null) _researchAssistant.Token = token;
        }

        /// <summary>
        /// After the cancel, a fresh source and token are pushed, so requests started afterwards
        /// are not born cancelled.
        /// </summary>
        private void CancelAndRefreshTokens()
        {
            try { _cts?.Cancel(); } catch { }
            _cts?.Dispose();
            _cts = new CancellationTokenSource();
            PushTokenToAssistants();
        }

        // Forward StoryboardUpdated outward to the parent
        private void LessonAssistant_StoryboardUpdated(object sender, StoryboardUpdatedEventArgs e)
        {
            StoryboardUpdated?.Invoke(this, e);
        }

        /// <summary>
        /// The shared token cancels work in every assistant, not only the lesson one; the lane
        /// cancel also stops hub operations in the "lesson" lane.
        /// </summary>
        private void LessonAssistant_CancelRequested(object sender, EventArgs e)
        {
            CancelAndRefreshTokens();
            AiOperationHub.Instance.CancelLane("lesson");
        }

        private void StoryboardAssistant_CancelRequested(object sender, EventArgs e)
        {
            CancelAndRefreshTokens();
            AiOperationHub.Instance.CancelLane("storyboard");
        }

        /// <summary>
        /// Non-administrators get a message and nothing opens. An open window is restored from
        /// minimized and activated; otherwise a new window is built on the current SharedSession
        /// with a fresh template token.
        /// </summary>
        private void OnCreateStoryboardTypeClick(object sender, RoutedEventArgs e)
        {
            if (!CanUseStoryboardTemplateAssistant)
            {
                AiMessageBox.Show(this,
                    "Only project administrators can create or import storyboard templates.",
                    "Storyboard Template Assistant",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            PushTokenToAssistants();
            if (_storyboardTemplateAssistantWindow != null)
            {
                if (_storyboardTemplateAssistantWindow.WindowState == WindowState.Minimized)
                    _storyboardTemplateAssistantWindow.WindowState = WindowState.Normal;
                _storyboardTemplateAssistantWindow.Activate();
                return;
            }

            // The window gets its own token, which CancelAndRefreshTokens does not touch; it is
            // cancelled when the lesson becomes read-only or the control shuts down.
            _templateCts?.Dispose();
            _templateCts = new CancellationTokenSource();
            _storyboardTemplateAssistantWindow = new StoryboardTemplateAssistant(SharedSession, _templateCts.Token)
            {
                Owner = OwnerWindow
            };
            // Clearing the field on close lets the next click build a new window instead of
            // activating a closed one.
            _storyboardTemplateAssistantWindow.Closed += (s, args) => _storyboardTemplateAssistantWindow = null;
            _storyboardTemplateAssistantWindow.Show();
        }

        /// <summary>
        /// Null when there is no current Application, in which case the windows open without an
        /// owner.
        /// </summary>
        private static Window OwnerWindow => Application.Current?.MainWindow;

        /// <summary>
        /// Idempotent through _shutDown. The template work and window go first, then the Graphic
        /// Factory, the static StateData handlers and the reference library. Assistant handlers are
        /// removed before the shared token is cancelled.
        /// </summary>
        public void Shutdown()
        {
            if (_shutDown)
                return;

            _shutDown = true;
            try { _templateCts?.Cancel(); } catch { }
            _storyboardTemplateAssistantWindow?.Close();
            if (_graphicFactory != null)
            {
                _graphicFactory.Shutdown();
                _graphicFactory.DataChanged -= OnLessonDataChanged;
                _graphicFactory.CloseRequested -= OnGraphicFactoryCloseRequested;
            }

            StateData.StoryboardChanged -= OnStoryboardChanged;
            StateData.LessonReplaced -= OnLessonReplaced;
            StateData.DatabaseChanged -= OnDatabaseChanged;
            StateData.LessonLockChanged -= OnLessonEditabilityChanged;
            _referenceLibrary.Dispose();

            if (_lessonAssistant != null)
            {
                _lessonAssistant.CancelRequested -= LessonAssistant_CancelRequested;
                _lessonAssistant.DataChanged -= OnLessonDataChanged;
                _lessonAssistant.StoryboardUpdated -= LessonAssistant_StoryboardUpdated;
            }

            if (_storyboardAssistant != null)
            {
                _storyboardAssistant.CancelRequested -= StoryboardAssistant_CancelRequested;
                _storyboardAssistant.DataChanged -= OnStoryboardDataChanged;
            }

            _contentAssistant.DataChanged -= OnStoryboardDataChanged;

            // Cancel any AI call.
            try { _cts?.Cancel(); } catch { }
            _cts?.Dispose();
            // With _cts null, a later EnsureCts would create a new source rather than use a
            // disposed one.
            _cts = null;
        }

        /// <summary>
        /// The dialog starts in the saved folder, or in My Documents when that setting is blank or
        /// the folder no longer exists. The folder of the first chosen file is saved for next time.
        /// </summary>
        private void OnAddFilesClick(object sender, RoutedEventArgs e)
        {
            string initialFolder = Settings.Default.AssistantResourceFolder;
            if (string.IsNullOrWhiteSpace(initialFolder) || !Directory.Exists(initialFolder))
                initialFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

            var openFileDialog = new Microsoft.Win32.OpenFileDialog
            {
                Filter = "Pictures and short files (*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp;*.pdf;*.docx;*.txt;*.md;*.json)|" +
                         "*.png;*.jpg;*.jpeg;*.gif;*.bmp;*.webp;*.pdf;*.docx;*.txt;*.md;*.json|All files (*.*)|*.*",
                Multiselect = true,
                InitialDirectory = initialFolder
            };

            if (openFileDialog.ShowDialog() != true)
                return;

            // ShowDialog returned true, so FileNames holds at least one path.
            string selectedFolder = Path.GetDirectoryName(openFileDialog.FileNames[0]);
            Settings.Default.AssistantResourceFolder = selectedFolder;
            Settings.Default.Save();

            var files = new List<UploadedAssistantFile>(_uploadedFiles);
            foreach (var filePath in openFileDialog.FileNames)
            {
                // Case-insensitive path check against the growing list, so C:\A.png already
                // attached, or chosen again as c:\a.PNG, is skipped.
                if (files.Any(f => string.Equals(f.LocalPath, filePath, StringComparison.OrdinalIgnoreCase)))
                    continue;

                try
                {
                    // One bad file shows a message and the loop goes on, so the other selected
                    // files are still attached.
                    files.Add(QuickAttachments.Create(filePath));
                }
                catch (InvalidOperationException iox)
                {
                    // A recognised format whose payload can't be used. Say why, and
                    // keep the remaining files.
                    AiMessageBox.Show(this,
                        Path.GetFileName(filePath) + Environment.NewLine + Environment.NewLine + iox.Message,
                        "Quick Attachments",
                        MessageBoxButton.OK, MessageBoxImage.Information);
                }
                catch (Exception ex)
                {
                    // Any other failure is reported as unreadable, with a warning icon instead of
                    // the information icon used above.
                    AiMessageBox.Show(this,
                        "\"" + Path.GetFileName(filePath) + "\" could not be read." +
                        Environment.NewLine + Environment.NewLine + ex.Message,
                        "Quick Attachments",
                        MessageBoxButton.OK, MessageBoxImage.Warning);
                }
            }

            // Assigned whole so the binding is notified of the new list.
            UploadedFiles = files;
        }

        private void OnRemoveQuickAttachment(object sender, RoutedEventArgs e)
        {
            // The sender is the remove button inside a list item, whose DataContext is the
            // attachment it belongs to.
            var file = (sender as FrameworkElement)?.DataContext as UploadedAssistantFile;
            if (file == null) return;

            // Whole-list reassignment, as in the add path.
            UploadedFiles = _uploadedFiles.Where(f => !ReferenceEquals(f, file)).ToList();
        }

        /// <summary>
        /// Forwards with the original sender, not this control, so listeners can tell which
        /// assistant changed the data.
        /// </summary>
        private void OnStoryboardDataChanged(object sender, Impression.Editors.DataEditors.DataChangedEventArgs e)
        {
            DataChanged?.Invoke(sender, e);
        }
        private void OnLessonDataChanged(object sender, Impression.Editors.DataEditors.DataChangedEventArgs e)
        {
            DataChanged?.Invoke(sender, e);
        }

        /// <summary>
        /// Only a dialog that returns true reconnects; a cancelled dialog leaves the current
        /// session and connection as they are.
        /// </summary>
        private async void OnOpenAiAccounts(object sender, RoutedEventArgs e)
        {
            var dialog = new AiAccountsWindow { Owner = OwnerWindow };
            bool? result = dialog.ShowDialog();

            if (result == true)
                await ReinitializeFromSelectedProviderAsync();
        }

        private void OnGenerateScratchGraphics(object sender, RoutedEventArgs e)
        {
            ToggleGraphicFactory();
            // Raised even when the toggle only showed a message and changed nothing; bindings then
            // just reread the same value.
            NotifyPropertyChanged(nameof(IsGraphicFactoryOpen));
        }

        /// <summary>
        /// Needs an open lesson, an OpenAiSession and a root client. A panel built for a different
        /// session is rebuilt only when idle; a running panel is kept as is. When the panel is
        /// already open, this call hides it.
        /// </summary>
        private void ToggleGraphicFactory()
        {
            if (StateData.Lesson == null)
            {
                AiMessageBox.Show(this, "Open a lesson before using the Graphic Factory.", "Graphic Factory",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            // The Graphic Factory is OpenAI-only.
            if (!(SharedSession is OpenAiSession openAiSession) || SharedOpenAiClient == null)
            {
                AiMessageBox.Show(this, "The Graphic Factory currently requires the OpenAI provider.", "Graphic Factory",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            if (IsGraphicFactoryOpen)
            {
                HideGraphicFactory();
                return;
            }

            if (_graphicFactory != null && !ReferenceEquals(_graphicFactory.Session, openAiSession) && !_graphicFactory.IsRunning)
            {
                _graphicFactory.Shutdown();
                _graphicFactory.DataChanged -= OnLessonDataChanged;
                _graphicFactory.CloseRequested -= OnGraphicFactoryCloseRequested;
                _graphicFactory = null;
            }

            if (_graphicFactory == null)
            {
                _graphicFactory = new GraphicFactoryPanel(openAiSession, SharedOpenAiClient);
                _graphicFactory.DataChanged += OnLessonDataChanged;
                _graphicFactory.CloseRequested += OnGraphicFactoryCloseRequested;
                _graphicFactoryHost.Content = _graphicFactory;
            }

            ShowGraphicFactory();
        }

        /// <summary>
        /// Both flags follow the hosts' Visibility, and ShowSidePanel allows only one of them to be
        /// visible at a time.
        /// </summary>
        public bool IsGraphicFactoryOpen => _graphicFactoryHost != null && _graphicFactoryHost.Visibility == Visibility.Visible;
        public bool IsResearchPanelOpen => _researchPanel != null && _researchPanel.Visibility == Visibility.Visible;

        private void ShowGraphicFactory()
        {
            ShowSidePanel(_graphicFactoryHost, ref _graphicFactoryWidth);
        }

        private void HideGraphicFactory()
        {
            if (IsGraphicFactoryOpen)
                HideSidePanel();
        }

        private void OnGraphicFactoryCloseRequested(object sender, EventArgs e)
        {
            HideGraphicFactory();
        }

        private void OnResearchRailClick(object sender, RoutedEventArgs e)
        {
            if (IsResearchPanelOpen)
            {
                HideSidePanel();
                return;
            }

            ShowSidePanel(_researchPanel, ref _researchWidth);
        }

        private void OnCloseResearchPanel(object sender, RoutedEventArgs e)
        {
            HideSidePanel();
        }

        /// <summary>
        /// Saves the width of the currently open panel before switching. For example, with research
        /// open at 500, showing the factory sets _researchWidth to 500 and the column to
        /// _graphicFactoryWidth, 470 by default. The width argument is only read.
        /// </summary>
        private void ShowSidePanel(FrameworkElement panel, ref double width)
        {
            RememberSidePanelWidth();

            _researchPanel.Visibility = ReferenceEquals(panel, _researchPanel) ? Visibility.Visible : Visibility.Collapsed;
            _graphicFactoryHost.Visibility = ReferenceEquals(panel, _graphicFactoryHost) ? Visibility.Visible : Visibility.Collapsed;
            // The splitter column is 6 wide and the panel column at least 340, whatever width was
            // remembered.
            _sidePanelSplitterColumn.Width = new GridLength(6);
            _sidePanelColumn.MinWidth = 340;
            _sidePanelColumn.Width = new GridLength(width);

            _sidePanelSplitter.Visibility = Visibility.Visible;
            _sidePanel.Visibility = Visibility.Visible;
            NotifySidePanelChanged();
        }

        /// <summary>
        /// The width is saved first, then the panels, splitter and both columns collapse to zero
        /// width.
        /// </summary>
        private void HideSidePanel()
        {
            RememberSidePanelWidth();

            _researchPanel.Visibility = Visibility.Collapsed;
            _graphicFactoryHost.Visibility = Visibility.Collapsed;
            _sidePanel.Visibility = Visibility.Collapsed;
            _sidePanelSplitter.Visibility = Visibility.Collapsed;
            _sidePanelColumn.MinWidth = 0;
            _sidePanelColumn.Width = new GridLength(0);
            _sidePanelSplitterColumn.Width = new GridLength(0);
            NotifySidePanelChanged();
        }

        /// <summary>
        /// A collapsed column reports an ActualWidth of 0, so a hidden panel never overwrites its
        /// stored width.
        /// </summary>
        private void RememberSidePanelWidth()
        {
            double width = _sidePanelColumn.ActualWidth;
            if (width <= 0)
                return;

            if (IsResearchPanelOpen)
                _researchWidth = width;
            else if (IsGraphicFactoryOpen)
                _graphicFactoryWidth = width;
        }

        private void NotifySidePanelChanged()
        {
            NotifyPropertyChanged(nameof(IsGraphicFactoryOpen));
            NotifyPropertyChanged(nameof(IsResearchPanelOpen));
        }


        /// <summary>
        /// Delegates to the content assistant, which holds the editing context.
        /// </summary>
        public void ClearContext()
        {
            _contentAssistant.ClearContext();
        }
        /// <summary>
        /// Passes the property, its collection, child element, editing control and content type
        /// straight to the content assistant.
        /// </summary>
        public void LoadContext(string propertyName, PersistedPropertiesCollection ppc, string childElementName, object control, string contentType = "")
        {
            _contentAssistant.LoadContext(propertyName, ppc, childElementName, control, contentType);
        }
        #endregion

        #region INotifyPropertyChanged members
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Passes the name as given, so callers must spell the property name exactly for bindings
        /// to update.
        /// </summary>
        protected void NotifyPropertyChanged(String info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }


        /// <summary>
        /// Does nothing without a lesson or a selected tab, and acts only on the storyboard and
        /// lesson tabs. With no session the assistant starts on ClientReady; otherwise it starts at
        /// once. A handler is added on each call while Session stays null.
        /// </summary>
        private async Task NotifyTabDataChangedAsync()
        {
            try
            {
                if (StateData.Lesson == null)
                    return;

                if (SelectedTab == null)
                    return;

                switch (_selectedTabName)
                {
                    case "StoryboardAssistantTab":
                        if (_storyboardAssistant.Session == null)
                        {
                            _storyboardAssistant.ClientReady += async (s, e) =>
                            {
                                try
                                {
                                    await _storyboardAssistant.InitializeAsssistantAsync();
                                }
                                catch (Exception ex)
                                {
                                    MessageBox.Show("An unexpected error occurred while initializing the Storyboard Assistant:\n" + ex.Message, "Assistant Error", MessageBoxButton.OK, MessageBoxImage.Error);
                                }
                            };
                        }
                        else
                        {
                            try
                            {
                                await _storyboardAssistant.InitializeAsssistantAsync();
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show("An unexpected error occurred while initializing the Storyboard Assistant:\n" + ex.Message, "Assistant Error", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                        }
                        break;

                    case "LessonAssistantTab":
                        if (_lessonAssistant.Session == null)
                        {
                            _lessonAssistant.ClientReady += async (s, e) =>
                            {
                                try
                                {
                                    await _lessonAssistant.InitializeAsssistantAsync();
                                }
                                catch (Exception ex)
                                {
                                    // Exceptions tagged "AlreadyReported" in their Data have been
                                    // shown elsewhere, so no second message box appears.
                                    if (!ex.Data.Contains("AlreadyReported"))
                                    {
                                        MessageBox.Show("An unexpected error occurred while initializing the Lesson Assistant:\n" + ex.Message, "Assistant Error", MessageBoxButton.OK, MessageBoxImage.Error);
                                    }
                                }
                            };
                        }
                        else
                        {
                            try
                            {
                                await _lessonAssistant.InitializeAsssistantAsync();
                            }
                            catch (Exception ex)
                            {
                                if (!ex.Data.Contains("AlreadyReported"))
                                {
                                    MessageBox.Show("An unexpected error occurred while initializing the Lesson Assistant:\n" + ex.Message, "Assistant Error", MessageBoxButton.OK, MessageBoxImage.Error);
                                }
                            }
                        }
                        break;
                }
            }
            catch (Exception ex)
            {
                // Catches whatever escapes the tab cases, so the async void callers never get an
                // unhandled exception from here.
                MessageBox.Show("TabDataChanged Error: " + ex.Message);
            }
        }

        #endregion

        #region StaticMethods

        /// <summary>
        /// Reads the text contents of a PRD/TRD guide, locating the right file based on settings:
        ///   1. <c>AI_GuidesFolderPath</c> from ProjectProperties.General — if non-empty
        ///      AND the file exists in that folder.
        ///   2. otherwise, the app's internal <c>AI/Resources</c> folder.
        ///   3. otherwise, <see cref="string.Empty"/> (caller decides whether to fall back further).
        /// </summary>
        /// <param name="fileName">Just the file name, e.g. "Impression_AI_Overview.txt".</param>
        public static string ReadGuide(string fileName)
        {
            // With AI_GuidesFolderPath set to D:\Guides and D:\Guides\x.txt present, that file is
            // read. Otherwise it tries BaseDirectory\AI\Resources\x.txt, and returns an empty
            // string when both are missing. Read errors are not caught.
            string customPath = ProjectProperties.General.GetString("AI_GuidesFolderPath", null);
            if (!string.IsNullOrWhiteSpace(customPath))
            {
                string candidate = Path.Combine(customPath, fileName);
                if (File.Exists(candidate)) return File.ReadAllText(candidate);
            }
            string fallback = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI", "Resources", fileName);
            if (File.Exists(fallback)) return File.ReadAllText(fallback);
            return string.Empty;
        }

        #endregion

    }
}
