/*
 * Hosts a chat panel that turns a free-text request into a storyboard and can then generate
 * graphics for that storyboard's asset slots. Assigning a Session builds a
 * StoryboardResponsesService, which is initialized with the storyboard guide and a summary of the
 * common layout. Each storyboard change rebuilds the current type's layout XML, and every request
 * carries that layout together with the storyboard's JSON. A generate click checks video media,
 * then asks the service up to three times for parseable JSON with the open storyboard's SBID,
 * applies it, and raises DataChanged with clones of the storyboard before and after. The graphic
 * batch collects graphic slots from the layouts, writes one PNG per slot into the media folder and
 * repoints each asset, while most option properties read and write the shared LessonMediaSettings.
 */
using ImpressionScribe.AI.OpenAI;
using ImpressionScribe.Properties;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

using OpenAI.Images;
using OpenAI.Responses;

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Xml.Linq;

using Impression.Components;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using Grid = System.Windows.Controls.Grid;

namespace ImpressionScribe.AI.OpenAI
{
    public partial class StoryboardAssistant : UserControl, INotifyPropertyChanged, IComponentConnector
    {
        /// <summary>
        /// Variables and Properties
        /// </summary>
        /// 
        public static readonly DependencyProperty SessionProperty =
        DependencyProperty.Register("Session", typeof(IAiSession),
            typeof(StoryboardAssistant), new FrameworkPropertyMetadata(null,
            new PropertyChangedCallback(OnSessionChanged)
            ));

        /// <summary>
        /// Changes to ReferenceFiles are copied into _referenceFiles by the change callback, and
        /// that list goes with every storyboard request made from the generate button.
        /// </summary>
        public static readonly DependencyProperty ReferenceFilesProperty =
        DependencyProperty.Register("ReferenceFiles", typeof(List<UploadedAssistantFile>),
            typeof(StoryboardAssistant), new FrameworkPropertyMetadata(null,
            new PropertyChangedCallback(OnReferenceFilesChanged)
            ));

        /// <summary>
        /// Raised right after a non-null Session is assigned. SetSession is async void, so handlers
        /// can run before the service has finished initializing and before the layout refresh is
        /// done.
        /// </summary>
        public event EventHandler? ClientReady;
        /// <summary>
        /// Raised with a clone of the storyboard after an AI edit and a clone from before it, as a
        /// List change. Both the JSON update and the graphic batch raise it.
        /// </summary>
        public event DataChangedEventHandler? DataChanged;
        /// <summary>
        /// Only the cancel button raises this. Cancellation takes effect through the token the host
        /// supplies in Token, because this control never cancels anything itself.
        /// </summary>
        public event EventHandler? CancelRequested;
        /// <summary>
        /// Passed unchanged to every SendMessageAsync call in the retry loop of
        /// GenerateStoryboardAsync.
        /// </summary>
        public ResponseReasoningEffortLevel ReasoningLevel { get; set; } = ResponseReasoningEffortLevel.Low;

        /// <summary>
        /// Layout XML of the open storyboard's type, with an sbType attribute on its root. It is
        /// empty when the template has no layout. It drives slot discovery and the video-sequencer
        /// check, and it is sent as request context.
        /// </summary>
        string _storyboardLayout = string.Empty;
        /// <summary>
        /// Raw common layout XML, kept only to be sent in the request context.
        /// </summary>
        string _commonLayout = string.Empty;
        /// <summary>
        /// Guide text read once in the constructor and handed to the service when it is
        /// initialized.
        /// </summary>
        string _storyboardGuidelinesMarkdown = string.Empty;

        /// <summary>
        /// Null until a Session is assigned. While it is null, OnStoryboardChanged and
        /// OnLessonChanged do nothing and InitializeAsssistantAsync throws.
        /// </summary>
        StoryboardResponsesService? _storyboardAssistantService = null;
        /// <summary>
        /// Parsed common layout. It is passed to the service at initialization and is also scanned
        /// for common graphic slots.
        /// </summary>
        CommonLayoutSummary? _commonLayoutSummary = null;

        /// <summary>
        /// Starts as an empty list and is overwritten, possibly with null, whenever ReferenceFiles
        /// changes.
        /// </summary>
        List<UploadedAssistantFile>? _referenceFiles = new();

        /// <summary>
        /// Set only after the service's InitializeAsync completes. Reset clears it so that the next
        /// storyboard change initializes the service again.
        /// </summary>
        private bool _serviceInitialized;
        private bool _isProcessing;
        /// <summary>
        /// Kept between openings of the batch options dialog so the last choice is offered again.
        /// It starts false.
        /// </summary>
        private bool _replaceExistingStoryboardGraphics;
        /// <summary>
        /// Token used for initialization, for the image batch, and as the parent token for the
        /// operation begun in GenerateStoryboardAsync. It defaults to CancellationToken.None.
        /// </summary>
        CancellationToken _token = CancellationToken.None;

        private string _processingStatus = string.Empty;
        /// <summary>
        /// Defaults to true, so automatic batches ask for images fitted to slot dimensions wherever
        /// those dimensions are known.
        /// </summary>
        private bool _fitStoryboardGraphicsToDimensions = true;

        public StoryboardAssistant()
        {
            InitializeComponent();
            // Binding to itself lets the XAML bind straight to the properties declared here.
            DataContext = this;

            // Storyboard-specific guidance lives in its own guide.
            _storyboardGuidelinesMarkdown = SmartContentAssistant.ReadGuide("StoryboardGenerationGuidelines.md");
        }

        public CancellationToken Token { get => _token; set => _token = value; }

        /// <summary>
        /// Notifies on every assignment, even when the value is unchanged, unlike
        /// ServiceInitialized, which checks for a change first.
        /// </summary>
        public bool IsProcessing
        {
            get => _isProcessing;
            set
            {
                _isProcessing = value;
                NotifyPropertyChanged("IsProcessing");
            }
        }

        public bool ServiceInitialized
        {
            get => _serviceInitialized;
            set
            {
                if (_serviceInitialized != value)
                {
                    _serviceInitialized = value;
                    NotifyPropertyChanged("ServiceInitialized");
                }
            }
        }

        /// <summary>
        /// Also notifies on every assignment, so each new status text reaches the view.
        /// </summary>
        public string ProcessingStatus
        {
            get => _processingStatus;
            set
            {
                _processingStatus = value;
                NotifyPropertyChanged("ProcessingStatus");
            }
        }

        /// <summary>
        /// The picker lists come directly from LessonMediaSettings, so every view that edits these
        /// settings offers the same choices.
        /// </summary>
        public IReadOnlyList<string> GraphicsModes => LessonMediaSettings.GraphicsModes;
        public IReadOnlyList<string> GraphicsQualities => LessonMediaSettings.GraphicsQualities;
        public IReadOnlyList<string> NarrationModes => LessonMediaSettings.NarrationModes;
        public IReadOnlyList<string> Voices => LessonMediaSettings.Voices;
        public IReadOnlyList<string> PolygonPointSpacings => LessonMediaSettings.PolygonPointSpacings;
        public IReadOnlyList<string> StoryboardGraphicsScopes => LessonMediaSettings.StoryboardGraphicsScopes;

        // These are the shared lesson-media preferences.
        public string SelectedGraphicsMode
        {
            get => LessonMediaSettings.GraphicsModeLabel;
            // The graphics mode determines the two derived flags below, so both are re-notified
            // along with the mode itself.
            set { LessonMediaSettings.GraphicsModeLabel = value; NotifyPropertyChanged("SelectedGraphicsMode"); NotifyPropertyChanged("IsProductionGraphics"); NotifyPropertyChanged("IsGraphicsGenerated"); }
        }
        /// <summary>
        /// Both flags are computed from the current mode on every read rather than stored.
        /// </summary>
        public bool IsProductionGraphics => LessonMediaSettings.GraphicsMode == LessonGraphicsMode.Production;
        public bool IsGraphicsGenerated => LessonMediaSettings.GraphicsMode != LessonGraphicsMode.None;

        public string SelectedGraphicsQuality
        {
            get => LessonMediaSettings.GraphicsQualityLabel;
            set { LessonMediaSettings.GraphicsQualityLabel = value; NotifyPropertyChanged("SelectedGraphicsQuality"); }
        }
        public string SelectedStoryboardGraphicsScope
        {
            get => LessonMediaSettings.StoryboardGraphicsScopeLabel;
            set { LessonMediaSettings.StoryboardGraphicsScopeLabel = value; NotifyPropertyChanged("SelectedStoryboardGraphicsScope"); }
        }
        public string SelectedNarrationMode
        {
            get => LessonMediaSettings.NarrationModeLabel;
            // The narration mode determines IsNarrationEnabled, so that property is re-notified as
            // well.
            set { LessonMediaSettings.NarrationModeLabel = value; NotifyPropertyChanged("SelectedNarrationMode"); NotifyPropertyChanged("IsNarrationEnabled"); }
        }
        public bool IsNarrationEnabled => LessonMediaSettings.NarrationEnabled;
        public string SelectedVoice
        {
            get => LessonMediaSettings.VoiceLabel;
            set { LessonMediaSettings.VoiceLabel = value; NotifyPropertyChanged("SelectedVoice"); }
        }
        public bool KeepDiagnosticsLog
        {
            // Reads and writes a static flag, so toggling it here changes diagnostics logging for
            // every user of AiDiagnosticsLog.
            get => AiDiagnosticsLog.Enabled;
            set { AiDiagnosticsLog.Enabled = value; NotifyPropertyChanged("KeepDiagnosticsLog"); }
        }
        private void OnOpenDiagnosticsFolderClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // CreateDirectory does nothing when the folder already exists, so Explorer always
                // gets a folder to open. The quotes keep a path with spaces as a single argument.
                Directory.CreateDirectory(AiDiagnosticsLog.Folder);
                Process.Start("explorer.exe", "\"" + AiDiagnosticsLog.Folder + "\"");
            }
            catch (System.Exception ex) { AiMessageBox.Show(this, "The log folder could not be opened: " + ex.Message, "AI Diagnostics", MessageBoxButton.OK, MessageBoxImage.None); }
        }
        public string SelectedPolygonPointSpacing
        {
            get => LessonMediaSettings.PolygonPointSpacingLabel;
            set { LessonMediaSettings.PolygonPointSpacingLabel = value; NotifyPropertyChanged("SelectedPolygonPointSpacing"); }
        }
        /// <summary>
        /// The change check prevents a redundant notification when the dialog result writes back
        /// the same value.
        /// </summary>
        public bool ReplaceExistingStoryboardGraphics
        {
            get => _replaceExistingStoryboardGraphics;
            set
            {
                if (_replaceExistingStoryboardGraphics != value)
                {
                    _replaceExistingStoryboardGraphics = value;
                    NotifyPropertyChanged(nameof(ReplaceExistingStoryboardGraphics));
                }
            }
        }

        public bool FitStoryboardGraphicsToDimensions
        {
            get => _fitStoryboardGraphicsToDimensions;
            set
            {
                if (_fitStoryboardGraphicsToDimensions != value)
                {
                    _fitStoryboardGraphicsToDimensions = value;
                    NotifyPropertyChanged(nameof(FitStoryboardGraphicsToDimensions));
                }
            }
        }

        //INotifyPropertyChanged interface
        public event PropertyChangedEventHandler? PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged only when a handler is attached.
        /// </summary>
        protected void NotifyPropertyChanged(string info) { if (PropertyChanged != null) PropertyChanged(this, new PropertyChangedEventArgs(info)); }

        /// <summary>
        /// Session Handling
        /// </summary>
        /// 
        public IAiSession Session
        {
            get { return (IAiSession)GetValue(SessionProperty); }
            set { SetValue(SessionProperty, value); }
        }

        /// <summary>
        /// Assigning null does nothing, and any existing service stays in place. A new session
        /// rebuilds the service and then raises ClientReady without waiting for the asynchronous
        /// refresh.
        /// </summary>
        private static void OnSessionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            StoryboardAssistant? assitant = d as StoryboardAssistant;
            if (e.NewValue != null)
            {
                assitant.SetSession();
                assitant.ClientReady?.Invoke(assitant, EventArgs.Empty);
            }
        }

        private async void SetSession()
        {
            try
            {
                // Every Session assignment replaces the service object with a new one built on
                // that session.
                _storyboardAssistantService = new StoryboardResponsesService(Session);

                // OnStoryboardChanged catches its own errors and writes them to the console. The
                // failures caught below therefore come from constructing the service or from
                // OnLessonChanged.
                await OnStoryboardChanged();

                // The open lesson's ID is passed only when a lesson is loaded.
                if (StateData.Lesson != null)
                {
                    _storyboardAssistantService.OnLessonChanged(StateData.Lesson.LessonID);
                }
            }
            catch (ArgumentException argExp)
            {
                // An ArgumentException is reported as an invalid session. Any other exception is
                // reported as a general initialization failure.
                AiMessageBox.Show(this, "Invalid OpenAI session. Please ensure it’s properly initialized." +
                    "\n\nDetails:\n" + argExp.Message, "Invalid Client", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
            catch (Exception exp)
            {
                AiMessageBox.Show(this, "Failed to initialize Storyboard Assistant." +
                    "\n\nDetails:\n" + exp.Message, "Initialization Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Reference Files
        /// </summary>
        /// 
        public List<UploadedAssistantFile>? ReferenceFiles
        {
            get { return (List<UploadedAssistantFile>)GetValue(ReferenceFilesProperty); }
            set { SetValue(ReferenceFilesProperty, value); }
        }

        /// <summary>
        /// Runs for every change, including a change to null.
        /// </summary>
        private static void OnReferenceFilesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            StoryboardAssistant? assitant = d as StoryboardAssistant;
            assitant.SetReferenceFiles();
        }

        private void SetReferenceFiles()
        {
            _referenceFiles = ReferenceFiles;
        }

        /// <summary>
        /// Needs a service and an open storyboard, and otherwise returns without touching the chat.
        /// It initializes the service once, clears the chat, and rebuilds the layout fields for the
        /// storyboard's type. Errors only reach the console.
        /// </summary>
        public async Task OnStoryboardChanged()
        {
            if (_storyboardAssistantService == null)
                return;

            if (StateData.Storyboard == null)
                return;

            try
            {
                if (!ServiceInitialized)
                {
                    // Initialization builds _storyboardLayout too, but the rebuild below still
                    // runs, so later calls pick up a change of storyboard type.
                    await InitializeAsssistantAsync();
                }

                // Always reset conversation visuals
                ClearChat();

                // The layout comes from the template properties for this storyboard type. An empty
                // default collection is used when the template has none.
                var sbType = StateData.Storyboard.SBType;

                // Rebuild layout xml fresh for that sbType
                var layoutXml =
                    ProjectProperties.Templates.GetPPC(sbType, new PersistedPropertiesCollection("properties"))
                    .GetString("layout", string.Empty);

                // Unlike initialization, a missing layout is not an error here. The field is
                // emptied, which makes the video check pass and skips the layout-driven slot scan.
                if (!string.IsNullOrWhiteSpace(layoutXml))
                {
                    _storyboardLayout = AddStoryboardTypeToLayout(layoutXml, sbType);
                }
                else
                {
                    _storyboardLayout = "";
                }

                // The common layout is stored raw for the request context and also parsed into the
                // summary used for slot discovery.
                _commonLayout = ProjectProperties.SbGeneral.GetString("CommonLayout", "");

                _commonLayoutSummary = CommonLayoutSummarizer.FromXml(_commonLayout);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error updating storyboard: " + ex.Message);
            }
        }

        /// <summary>
        /// Forwards the lesson ID to the service. It does nothing before a session exists.
        /// </summary>
        public void OnLessonChanged(string currentLessonId)
        {
            if (_storyboardAssistantService == null)
                return;

            _storyboardAssistantService.OnLessonChanged(currentLessonId);
        }

        private void OnCancelBusyOperationClick(object sender, RoutedEventArgs e)
        {
            CancelRequested?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Returns early when no storyboard is open or when the service is already initialized.
        /// Throws when no service exists yet.
        /// </summary>
        public async Task InitializeAsssistantAsync()
        {
            if (StateData.Storyboard == null)
                return;

            if (_storyboardAssistantService == null)
                throw new InvalidOperationException("Service not available.");

            if (ServiceInitialized)
                return;

            try
            {
                // The busy state is set before the chat and input are cleared, so the status is
                // visible during the remote call.
                ProcessingStatus = "Initializing Storyboard Assistant.  One moment please.";
                IsProcessing = true;
                ClearChat();
                StoryboardDescriptionInput.Text = string.Empty;

                // Build the layout of the current storyboard type from its template properties.
                var sbType = StateData.Storyboard.SBType;

                var layoutXml =
                    ProjectProperties.Templates.GetPPC(sbType, new PersistedPropertiesCollection("properties"))
                    .GetString("layout", string.Empty);

                // Here a missing layout aborts initialization. The catch below rethrows it as a
                // plain Exception carrying the same message.
                if (string.IsNullOrWhiteSpace(layoutXml))
                    throw new InvalidOperationException("Layout XML is not defined for the current storyboard type.");

                _storyboardLayout = AddStoryboardTypeToLayout(layoutXml, sbType);

                // Only the summary is refreshed here. _commonLayout itself is set by
                // OnStoryboardChanged.
                var commonXml = ProjectProperties.SbGeneral.GetString("CommonLayout", "");
                _commonLayoutSummary = CommonLayoutSummarizer.FromXml(commonXml);

                await _storyboardAssistantService.InitializeAsync(
                    _storyboardGuidelinesMarkdown,
                    _commonLayoutSummary,
                    _token
                    );

                // The flag is set only after the service call completes, so a canceled or failed
                // attempt is tried again on the next storyboard change.
                ServiceInitialized = true;
                IsProcessing = false;
            }
            catch (OperationCanceledException)
            {
                // Cancellation leaves ServiceInitialized false and reports in the chat instead of
                // throwing.
                AddChatMessage("Storyboard assistant initialization canceled.", false);
                IsProcessing = false;
            }
            catch (Exception ex)
            {
                IsProcessing = false;
                // IsProcessing is cleared first. Callers then receive a plain Exception that
                // carries only the original message.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Reset the storyboard assistant
        /// </summary>
        public void FlushConversation()
        {
            // Makes the same service call as the reset button, with a null argument, but leaves
            // the visible chat as it is.
            _storyboardAssistantService?.FlushConversationForStoryboard(null);
        }

        private void OnResetConversationClick(object sender, RoutedEventArgs e)
        {
            // Unlike FlushConversation, this also empties the chat panel.
            this._storyboardAssistantService?.FlushConversationForStoryboard(null);

            ClearChat();
        }

        private async void OnGenerateStoryboardClick(object sender, RoutedEventArgs e)
        {
            // Blank input is ignored without any message.
            if (string.IsNullOrWhiteSpace(StoryboardDescriptionInput.Text))
                return;
            
            // Video-sequencer storyboards need an existing video, so the request is blocked before
            // the busy state is set. The typed text stays in the box for a retry.
            if (!TryValidateVideoSequencerMedia(out var mediaValidationMessage))
            {
                AddChatMessage(mediaValidationMessage, false);
                AiMessageBox.Show(Window.GetWindow(this), mediaValidationMessage, "Video Required", MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            try
            {
                ProcessingStatus = "Generating Storyboard.  Please wait...";
                IsProcessing = true;

                // The request is echoed into the chat and the box is cleared before the await, so
                // the user's text stays visible even if generation fails.
                AddChatMessage(StoryboardDescriptionInput.Text, true);
                var request = StoryboardDescriptionInput.Text;
                StoryboardDescriptionInput.Text = string.Empty;

                // _referenceFiles may be null at this point. It is passed through unchanged.
                var decision = await GenerateStoryboardAsync(request, _referenceFiles);
                var message = string.Empty;

                // The ValidationFailed case shows its own warning dialog and leaves message empty,
                // so the bot row added below has no text.
                switch (decision.ResponseType)
                {
                    case StoryboardGenerationResponseTypes.Storyboard:
                        // Applies the validated JSON. Any warning text from the service is
                        // appended to the confirmation.
                        UpdateStoryboardFromJson(decision.StoryboardJson);
                        message = string.IsNullOrWhiteSpace(decision.Message)
                            ? "Storyboard updated."
                            : $"Storyboard updated. {decision.Message}";
                        break;
                    case StoryboardGenerationResponseTypes.Message:
                        message = decision.Message;
                        break;
                    case StoryboardGenerationResponseTypes.ValidationFailed:
                        HandleStoryboardJsonValidationFailure(decision.StoryboardJson, decision.Message);
                        break;
                    default:
                        message = "No storyboard was generated.";
                        break;
                }

                AddChatMessage(message, false);
                if (decision.ResponseType == StoryboardGenerationResponseTypes.Storyboard)
                {
                    // Reference sources are listed only after a storyboard was produced, and only
                    // when the service has a report to show.
                    AddSourcesRow(_storyboardAssistantService?.LastReferences);
                }

                // Automatic graphics run only after a storyboard was produced, when the settings
                // ask for all graphics and the mode is not None. Scratch mode writes to files with
                // a scratch prefix.
                if (decision.ResponseType == StoryboardGenerationResponseTypes.Storyboard &&
                    LessonMediaSettings.GenerateAllStoryboardGraphics &&
                    LessonMediaSettings.GraphicsMode != LessonGraphicsMode.None)
                {
                    // Preset options skip the dialog. The batch sets and clears IsProcessing
                    // itself, and the finally below clears it again afterwards.
                    await GenerateStoryboardGraphicsAsync(BuildAutomaticGraphicOptions(), LessonMediaSettings.GraphicsMode == LessonGraphicsMode.Scratch);
                }
            }
            catch (OperationCanceledException exp)
            {
                // A cancellation is reported both in a dialog and in the chat.
                AiMessageBox.Show(Window.GetWindow(this), "AI request canceled. " + exp.Message, "Request Canceled", MessageBoxButton.OK, MessageBoxImage.None);
                AddChatMessage("Storyboard generation canceled.", false);
            }
            catch (Exception ex)
            {
                AddChatMessage($"An unexpected error occurred: {ex.Message}", false);
                AiMessageBox.Show(this, $"An unexpected error occurred: {ex.Message}", "Error", MessageBoxButton.OK);
            }
            finally
            {
                // Cleared on every outcome, and only after any automatic batch has also finished.
                IsProcessing = false;
            }
        }

        /// <summary>
        /// Generates one image for each graphic slot that has a description, saves it as a PNG in
        /// the media folder and repoints the asset at it. A failure in one slot is counted and the
        /// loop moves on, while cancellation or a storyboard switch ends the batch. A single
        /// DataChanged covers all changes. It is raised in finally, so a partial batch is still
        /// reported, and a summary is then added to the chat.
        /// </summary>
        private async Task GenerateStoryboardGraphicsAsync(StoryboardGraphicBatchOptions presetOptions, bool scratch)
        {
            StoryboardGraphicBatchResult? batchResult = null;
            bool storyboardChanged = false;
            Storyboard? oldStoryboard = null;

            try
            {
                if (StateData.Storyboard == null)
                {
                    AddChatMessage("No storyboard is selected.", false);
                    // Early returns before the result object exists show their own message and
                    // skip the summary.
                    return;
                }

                if (Session?.Images == null)
                {
                    AddChatMessage("The current AI session does not support image generation.", false);
                    return;
                }

                // MediaPath with its tokens resolved against the open database. It is empty when
                // the setting or the database is missing.
                var resolvedMediaPath = ResolveMediaPath();
                if (string.IsNullOrWhiteSpace(resolvedMediaPath))
                {
                    AddChatMessage("The media path could not be resolved for this storyboard.", false);
                    return;
                }
                if (!Directory.Exists(resolvedMediaPath))
                {
                    AiMessageBox.Show(this,
                        "The resolved media path does not exist:\n" + resolvedMediaPath + "\n\nPlease verify your MediaPath setting.",
                        "Missing Media Path", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }

                // Slots with neither a filename nor a description are dropped before counting, so
                // TotalTargets leaves them out. Slots with only a filename stay in the list and
                // are later counted as missing a description.
                var allTargets = CollectStoryboardGraphicTargets()
                    .Where(target =>
                    {
                        var asset = target.Owner.GetAsset(target.PropertyName, null);

                        return !string.IsNullOrWhiteSpace(asset?.Filename) ||
                               !string.IsNullOrWhiteSpace(asset?.Description);
                    })
                    .ToList();
                if (allTargets.Count == 0)
                {
                    AddChatMessage("This storyboard has no graphics to generate.", false);
                    return;
                }

                // Automatic runs pass preset options. Null means the user is asked, and cancelling
                // the dialog ends the batch with no summary.
                var batchOptions = presetOptions ?? PromptForStoryboardGraphicBatchOptions();
                if (batchOptions == null)
                    return;

                batchResult = new StoryboardGraphicBatchResult
                {
                    TotalTargets = allTargets.Count
                };
                // Snapshot taken before any asset changes. It becomes the before value in
                // DataChanged.
                oldStoryboard = (Storyboard)StateData.Storyboard.Clone();

                ProcessingStatus = "Scanning storyboard graphics. Please wait...";
                IsProcessing = true;

                // The SBID is captured so that switching storyboards during the batch stops it,
                // instead of writing assets into a different storyboard.
                var expectedStoryboardId = StateData.Storyboard.SBID;
                var options = BuildStoryboardGraphicImageOptions(batchOptions);
                int processed = 0;

                foreach (var target in allTargets)
                {
                    // Cancellation is checked before each slot and is also passed into the
                    // grounding and image calls.
                    _token.ThrowIfCancellationRequested();

                    // The SBID comparison ignores case. A closed storyboard also counts as a
                    // switch.
                    if (StateData.Storyboard == null ||
                        !string.Equals(StateData.Storyboard.SBID, expectedStoryboardId, StringComparison.OrdinalIgnoreCase))
                    {
                        throw new OperationCanceledException("The active storyboard changed while graphics were being generated.", _token);
                    }

                    processed++;
                    ProcessingStatus = $"Generating storyboard graphic {processed} of {allTargets.Count}: {target.DisplayName}";

                    // Two fallbacks guarantee a non-null asset for the code below.
                    var asset = target.Owner.GetAsset(target.PropertyName, new AssetData(string.Empty, string.Empty)) ?? new AssetData(string.Empty, string.Empty);
                    var description = asset.Description?.Trim() ?? string.Empty;
                    if (string.IsNullOrWhiteSpace(description))
                    {
                        batchResult.SkippedMissingDescription++;
                        continue;
                    }

                    // The assigned path is where the current filename lives in the media folder.
                    // The output path always ends in .png. Example: an asset named photo.jpg gives
                    // an assigned path of photo.jpg and an output path of photo.png, both in the
                    // media folder.
                    string assignedPath = ResolveStoryboardGraphicAssignedPath(resolvedMediaPath, asset);
                    string outputPath = ResolveStoryboardGraphicOutputPath(resolvedMediaPath, asset);
                    // Scratch runs write next to the original under a prefix, so photo.png becomes
                    // __SCRATCH__photo.png and the real file is left alone.
                    if (scratch && !string.IsNullOrWhiteSpace(outputPath))
                        outputPath = Path.Combine(resolvedMediaPath, "__SCRATCH__" + Path.GetFileNameWithoutExtension(outputPath) + ".png");
                    // An empty output path means the asset has no usable filename.
                    if (string.IsNullOrWhiteSpace(outputPath))
                    {
                        batchResult.SkippedMissingFilename++;
                        continue;
                    }

                    bool assignedFileExists = !string.IsNullOrWhiteSpace(assignedPath) && File.Exists(assignedPath);
                    bool fileExists = assignedFileExists || File.Exists(outputPath);
                    bool logicalFilenameIsScratch = GraphicFactoryPanel.IsScratchFilename(asset.Filename);
                    // A slot is skipped when a file exists and replacing is off, unless
                    // GraphicFactoryPanel treats the current filename as scratch and this is not a
                    // scratch run. Example: filename __SCRATCH__x.png in a production run is
                    // regenerated even without ReplaceExisting, while a scratch run skips any
                    // existing file.
                    if (fileExists && !batchOptions.ReplaceExisting && (!logicalFilenameIsScratch || scratch))
                    {
                        batchResult.SkippedExisting++;
                        continue;
                    }

                    try
                    {
                        // The prompt includes the slot's display name and description, plus the
                        // batch guidance when there is any.
                        var prompt = BuildStoryboardGraphicPrompt(target, description, batchOptions.PromptGuidance);

                        var outputOptions = ResolveStoryboardGraphicOutputOptions(target, asset, batchOptions.FitToGraphicDimensions);
                        // Grounding looks up lesson references for the description. Any summary it
                        // returns is kept for the batch report.
                        var grounding = await ImageReferenceGrounding.ForOpenLessonAsync(description, _token);
                        if (grounding.Summary != null)
                        {
                            batchResult.ReferenceNotes.Add(target.DisplayName + ": " + grounding.Summary);
                        }
                        List<System.Windows.Media.Imaging.BitmapImage> images;
                        try
                        {
                            // One image is requested with the batch's quality and size. When
                            // fitting is on, the output options carry the slot's dimensions.
                            images = ToBitmaps(await ImageReferenceGrounding.GenerateAsync(Session.Images, prompt, grounding,
                                1, options, null, outputOptions, _token));
                        }
                        catch (Exception ex) when (IsImageSafetyRejection(ex))
                        {
                            // One more attempt before giving up on this graphic.
                            try
                            {
                                // A safety rejection gets exactly one retry with the same prompt.
                                // A second rejection fails the slot with rewording advice, and any
                                // other error fails the slot at once.
                                images = ToBitmaps(await ImageReferenceGrounding.GenerateAsync(Session.Images, prompt, grounding,
                                    1, options, null, outputOptions, _token));
                            }
                            catch (Exception ex2) when (IsImageSafetyRejection(ex2))
                            {
                                throw new InvalidOperationException(
                                    "the image service's safety filter rejected this description twice. Reword the description and regenerate it in the Graphic Factory.",
                                    ex2);
                            }
                        }
                        // The model actually used is recorded after every call that returns,
                        // before the result is checked for an image.
                        var usedModel = Session.Images.LastUsedModelOrDeployment;
                        if (!string.IsNullOrWhiteSpace(usedModel))
                        {
                            batchResult.RegisterUsedModel(usedModel);
                        }

                        // An empty result counts as a failure for this slot but does not stop the
                        // batch.
                        if (images == null || images.Count == 0 || images[0] == null)
                        {
                            batchResult.Failed++;
                            batchResult.FailureMessages.Add(target.DisplayName + ": no image was returned.");
                            continue;
                        }

                        var image = images[0];
                        // The PNG is written first. Only after the write succeeds is the old file
                        // removed and the asset updated.
                        SaveBitmapImageAsPng(image, outputPath);

                        // When the old file has a different path, for example a .jpg replaced by a
                        // .png, it is deleted so the slot keeps one file. An identical path is
                        // left alone, because the save already overwrote it.
                        if (assignedFileExists && !PathsMatch(assignedPath, outputPath) && File.Exists(assignedPath))
                        {
                            File.Delete(assignedPath);
                        }

                        // The asset is cloned and given only the bare file name, so the media
                        // folder stays implicit. A blank description is filled from the one used
                        // for the prompt.
                        var newAsset = (AssetData)(asset.Clone() ?? new AssetData(string.Empty, string.Empty));
                        newAsset.Filename = Path.GetFileName(outputPath);
                        if (string.IsNullOrWhiteSpace(newAsset.Description))
                        {
                            newAsset.Description = description;
                        }

                        // Writes the asset back into its owner, which is either the storyboard's
                        // properties or one of its child elements.
                        target.Owner.SetAsset(target.PropertyName, newAsset, EncodingTypes.Url);
                        storyboardChanged = true;

                        // Overwritten or Generated is decided by whether the assigned file or the
                        // output file existed before the save.
                        if (fileExists)
                        {
                            batchResult.Overwritten++;
                        }
                        else
                        {
                            batchResult.Generated++;
                        }

                        image = null;
                    }
                    catch (OperationCanceledException)
                    {
                        // Cancellation is rethrown to end the whole batch. Every other error is
                        // recorded against this slot only.
                        throw;
                    }
                    catch (Exception exp)
                    {
                        batchResult.Failed++;
                        batchResult.FailureMessages.Add(target.DisplayName + ": " + exp.Message);
                    }
                }
            }
            catch (OperationCanceledException)
            {
                // A result is created here when the exception came before one existed, so the
                // summary still appears.
                batchResult ??= new StoryboardGraphicBatchResult();
                batchResult.WasCanceled = true;
            }
            catch (Exception ex)
            {
                batchResult ??= new StoryboardGraphicBatchResult();
                batchResult.Failed++;
                batchResult.FailureMessages.Add(ex.Message);
            }
            finally
            {
                // DataChanged requires at least one saved asset and a storyboard that is still
                // open. The after clone is taken now, so a canceled batch reports the slots
                // finished so far.
                if (storyboardChanged && oldStoryboard != null && StateData.Storyboard != null)
                {
                    var storyboard = (Storyboard)StateData.Storyboard.Clone();
                    DataChanged?.Invoke(
                        this,
                        new DataChangedEventArgs(
                            "Storyboard",
                            storyboard,
                            oldStoryboard,
                            Impression.Components.DataChangeTypes.List,
                            null,
                            null));
                }

                IsProcessing = false;
            }

            // The summary is added after busy state ends. It is skipped only when the batch
            // returned before its result was created.
            if (batchResult != null)
            {
                AddChatMessage(batchResult.BuildSummary(), false);
            }
        }

        /// <summary>
        /// Collect the graphic slots of the whole storyboard.
        ///
        /// The layout-driven scan runs first over the storyboard's own properties and its
        /// children; then any canvasElement child holding a Graphic asset is added, and
        /// finally the graphic properties of the common layout and its child collections.
        /// The seen-key dedup prevents any double entry.
        /// </summary>
        private System.Collections.Generic.List<StoryboardGraphicBatchTarget> CollectStoryboardGraphicTargets()
        {
            List<StoryboardGraphicBatchTarget> targets = new List<StoryboardGraphicBatchTarget>();
            // A key is the owner's identity plus the property name, compared without case. A slot
            // found by two scans is kept once, with the display name from the first scan.
            HashSet<string> seenKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            Storyboard sb = StateData.Storyboard;
            if (sb == null)
            {
                return targets;
            }
            // Without a layout the type-specific scan is skipped, but canvas and common slots are
            // still collected.
            if (!string.IsNullOrWhiteSpace(_storyboardLayout))
            {
                LayoutSummary layoutSummary = LayoutSummarizer.SummarizeStoryboardLayoutXml(_storyboardLayout);
                foreach (var propertyEntry in layoutSummary.properties)
                {
                    if (IsGraphicLayoutProperty(propertyEntry.Value))
                        AddStoryboardGraphicTarget(targets, seenKeys, sb.Properties, propertyEntry.Key, "Storyboard / " + propertyEntry.Key);
                }
                if (layoutSummary.children?.items != null)
                {
                    foreach (ChildElement storyboardChild in sb.Children)
                    {
                        if (storyboardChild == null)
                            continue;
                        // Children are matched to layout definitions by name. Children with no
                        // matching definition are skipped in this scan.
                        if (!layoutSummary.children.items.TryGetValue(storyboardChild.Name, out var childDefinition))
                            continue;
                        foreach (var propertyEntry in childDefinition.properties)
                        {
                            if (IsGraphicLayoutProperty(propertyEntry.Value))
                                AddStoryboardGraphicTarget(targets, seenKeys, storyboardChild, propertyEntry.Key,
                                    "Children / " + storyboardChild.Name + " / " + propertyEntry.Key);
                        }
                    }
                }
            }
            foreach (ChildElement child in sb.Children)
            {
                if (child == null)
                    continue;
                if (!string.Equals(child.ElementType, "canvasElement", StringComparison.OrdinalIgnoreCase))
                    continue;
                // Any canvasElement whose Graphic value is an AssetData is included, whatever the
                // layout declares.
                if (child.GetValue("Graphic") is AssetData)
                    AddStoryboardGraphicTarget(targets, seenKeys, child, "Graphic", "Canvas / " + child.Name + " / Graphic");
            }
            if (_commonLayoutSummary != null)
            {
                // Null lists in the summary are treated as empty.
                foreach (PropertyDefinition property in (_commonLayoutSummary.properties ?? (System.Collections.Generic.IEnumerable<PropertyDefinition>)Array.Empty<PropertyDefinition>()))
                {
                    if (IsGraphicPropertyDefinition(property))
                        AddStoryboardGraphicTarget(targets, seenKeys, sb.Properties, property.propertyName, "Common / " + property.propertyName);
                }
                foreach (ChildElementCollectionDefinition collection in (_commonLayoutSummary.childElementCollections ?? (System.Collections.Generic.IEnumerable<ChildElementCollectionDefinition>)Array.Empty<ChildElementCollectionDefinition>()))
                {
                    if (string.IsNullOrWhiteSpace(collection.propertyName))
                        continue;
                    // Each common child collection is read from the storyboard's own properties
                    // under the collection's property name. A missing collection is skipped.
                    ChildElementCollection cec = sb.Properties.GetCEC(collection.propertyName, null);
                    if (cec == null)
                        continue;
                    foreach (ChildElement commonChild in (System.Collections.Generic.List<ChildElement>)cec)
                    {
                        ChildElementDefinition cefd = ResolveCommonChildDefinition(collection, commonChild);
                        if (cefd == null)
                            continue;
                        foreach (PropertyDefinition property in (cefd.properties ?? (System.Collections.Generic.IEnumerable<PropertyDefinition>)Array.Empty<PropertyDefinition>()))
                        {
                            if (IsGraphicPropertyDefinition(property))
                                AddStoryboardGraphicTarget(targets, seenKeys, commonChild, property.propertyName, "Common / " + collection.propertyName + " / " + commonChild.Name + " / " + property.propertyName);
                        }
                    }
                }
            }
            return targets;
        }
        /// <summary>
        /// A property is a graphic slot when its type is assetProp and its control type contains
        /// "graphic" in any case. For example, an assetProp with control type "graphicPicker"
        /// qualifies, and one with control type "audio" does not.
        /// </summary>
        private static bool IsGraphicLayoutProperty(LayoutPropertySummary propertySummary)
        {
            if (propertySummary == null)
                return false;
            if (!string.Equals(propertySummary.propertyType, "assetProp", StringComparison.OrdinalIgnoreCase))
                return false;
            return (propertySummary.controlType ?? string.Empty).IndexOf("graphic", StringComparison.OrdinalIgnoreCase) >= 0;
        }
        /// <summary>
        /// Applies the same test as IsGraphicLayoutProperty to common-layout definitions.
        /// </summary>
        private static bool IsGraphicPropertyDefinition(PropertyDefinition propertyDefinition)
        {
            if (propertyDefinition == null)
                return false;
            if (!string.Equals(propertyDefinition.propertyType, "assetProp", StringComparison.OrdinalIgnoreCase))
                return false;
            return (propertyDefinition.controlType ?? string.Empty).IndexOf("graphic", StringComparison.OrdinalIgnoreCase) >= 0;
        }
        /// <summary>
        /// A single matching definition wins. Among several matches, the one whose propertyName
        /// equals the child's name is taken first, then the one whose type equals its element type,
        /// then the first match. With no match, a collection that has exactly one definition uses
        /// it, and any other collection gives null.
        /// </summary>
        private static ChildElementDefinition? ResolveCommonChildDefinition(ChildElementCollectionDefinition collectionDefinition, ChildElement child)
        {
            if (collectionDefinition?.children == null || child == null)
                return null;
            var matches = collectionDefinition.children.Where((ChildElementDefinition definition) => CommonChildDefinitionMatches(definition, child)).ToList();
            if (matches.Count == 1)
                return matches[0];
            if (matches.Count > 1)
                return matches.FirstOrDefault((ChildElementDefinition definition) => string.Equals(definition.propertyName, child.Name, StringComparison.OrdinalIgnoreCase)) ?? matches.FirstOrDefault((ChildElementDefinition definition) => string.Equals(definition.type, child.ElementType, StringComparison.OrdinalIgnoreCase)) ?? matches[0];
            if (collectionDefinition.children.Count != 1)
                return null;
            return collectionDefinition.children[0];
        }
        /// <summary>
        /// Any of four case-insensitive matches counts: the child's name against propertyName or
        /// templatePropertyName, or its element type against type or layoutElementType.
        /// </summary>
        private static bool CommonChildDefinitionMatches(ChildElementDefinition definition, ChildElement child)
        {
            if (definition == null || child == null)
                return false;
            return string.Equals(definition.propertyName, child.Name, StringComparison.OrdinalIgnoreCase) || string.Equals(definition.templatePropertyName, child.Name, StringComparison.OrdinalIgnoreCase) || string.Equals(definition.type, child.ElementType, StringComparison.OrdinalIgnoreCase) || string.Equals(definition.layoutElementType, child.ElementType, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Child elements are keyed by ID and other collections by Name, so two children with the
        /// same name stay separate. Example: a child with ID 7 and the property Graphic gives the
        /// key ce:7|Graphic.
        /// </summary>
        private static void AddStoryboardGraphicTarget(List<StoryboardGraphicBatchTarget> targets,
            HashSet<string> seenKeys,
            PersistedPropertiesCollection? owner,
            string propertyName,
            string displayName)
        {
            if (owner == null || string.IsNullOrWhiteSpace(propertyName))
                return;

            var identityPrefix = owner is ChildElement child
                ? "ce:" + child.ID
                : "ppc:" + owner.Name;
            if (!seenKeys.Add($"{identityPrefix}|{propertyName}"))
                return;

            targets.Add(new()
            {
                Owner = owner,
                PropertyName = propertyName,
                DisplayName = displayName
            });
        }
        /// <summary>
        /// Results without PNG bytes are dropped, so the list can be shorter than the number
        /// requested. A null input gives an empty list.
        /// </summary>
        private static List<BitmapImage> ToBitmaps(List<GeneratedImageResult>? results)
        {
            return (results ?? new List<GeneratedImageResult>())
                .Where(result => result?.PngBytes != null && result.PngBytes.Length > 0)
                .Select(result => OpenAiImageService.ToBitmapImage(result.PngBytes))
                .ToList();
        }

        // Heuristic detection of an image-safety-filter rejection.
        private static bool IsImageSafetyRejection(Exception ex)
        {
            // Walks the exception and every inner exception, and returns true when any message
            // contains one of three phrases, ignoring case.
            for (Exception? e = ex; e != null; e = e.InnerException)
            {
                var message = e.Message ?? string.Empty;
                if (message.IndexOf("safety system", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    message.IndexOf("moderation_blocked", StringComparison.OrdinalIgnoreCase) >= 0 ||
                    message.IndexOf("content_policy_violation", StringComparison.OrdinalIgnoreCase) >= 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Fixed instructions come first, followed by the slot name and the description. The
        /// guidance sentence and section appear only when guidance is not blank, and the guidance
        /// is trimmed.
        /// </summary>
        private static string BuildStoryboardGraphicPrompt(StoryboardGraphicBatchTarget target, string description, string promptGuidance)
        {
            var builder = new StringBuilder();
            builder.AppendLine("You are an AI image assistant for an educational authoring tool.");
            builder.AppendLine("Create a clear instructional graphic based on the description below.");
            builder.AppendLine("Make the image visually informative, contextually relevant, and useful for teaching.");
            builder.AppendLine("Do not place readable text in the image unless the description explicitly asks for text.");
            if (!string.IsNullOrWhiteSpace(promptGuidance))
                builder.AppendLine("Apply the additional guidance to every generated graphic in this batch so the results feel consistent.");
            builder.AppendLine("Return only the generated image.");
            builder.AppendLine();
            builder.AppendLine("Graphic slot:");
            builder.AppendLine(target.DisplayName);
            builder.AppendLine();
            builder.AppendLine("Graphic description:");
            builder.AppendLine(description);
            if (!string.IsNullOrWhiteSpace(promptGuidance))
            {
                builder.AppendLine();
                builder.AppendLine("Additional batch guidance:");
                builder.AppendLine(promptGuidance.Trim());
            }
            return builder.ToString();
        }
        /// <summary>
        /// Reads Quality and Size through .Value, so both options must be non-null.
        /// </summary>
        private static ImageGenerationOptions BuildStoryboardGraphicImageOptions(StoryboardGraphicBatchOptions batchOptions)
        {
            return new ImageGenerationOptions
            {
                Quality = batchOptions.Quality.Value,
                Size = batchOptions.Size.Value,
            };
        }

        /// <summary>
        /// Returns null, meaning no resizing, when fitting is off or no positive size is known.
        /// Canvas elements use their Dimensions rectangle and other slots use the asset's media
        /// options. Example: a 400 by 300 canvas element gives a 400 by 300 contain fit, and a
        /// width of 0 gives null.
        /// </summary>
        private static GeneratedImageOutputOptions? ResolveStoryboardGraphicOutputOptions(
            StoryboardGraphicBatchTarget target,
            AssetData asset,
            bool fitToGraphicDimensions)
        {
            if (!fitToGraphicDimensions)
            {
                return null;
            }

            var width = 0;
            var height = 0;

            if (target?.Owner is ChildElement childElement &&
                string.Equals(childElement.ElementType, "canvasElement", StringComparison.OrdinalIgnoreCase))
            {
                var dimensions = childElement.GetRectangle("Dimensions", default(System.Drawing.Rectangle));
                width = dimensions.Width;
                height = dimensions.Height;
            }
            else if (asset?.MediaOptions != null)
            {
                width = asset.MediaOptions.Width;
                height = asset.MediaOptions.Height;
            }

            if (width <= 0 || height <= 0)
            {
                return null;
            }

            return new GeneratedImageOutputOptions
            {
                FitMode = GeneratedImageFitMode.Contain,
                TargetWidth = width,
                TargetHeight = height
            };
        }
        /// <summary>
        /// Options for automatic generation: the saved image size, the lesson-media graphics quality,
        /// no replacing of existing graphics and no prompting.
        /// </summary>
        private StoryboardGraphicBatchOptions BuildAutomaticGraphicOptions()
        {
            // Offers the same three sizes as the dialog. The saved label picks one, and an unknown
            // or empty setting falls back to square.
            var sizeOptions = new List<EnumOption<GeneratedImageSize>>
            {
                new() { Label = "Square (1024×1024)", Value = GeneratedImageSize.W1024xH1024 },
                new() { Label = "Landscape (1536×1024)", Value = GeneratedImageSize.W1536xH1024 },
                new() { Label = "Portrait (1024×1536)", Value = GeneratedImageSize.W1024xH1536 },
            };

            var size = sizeOptions.FirstOrDefault((EnumOption<GeneratedImageSize> option) =>
                string.Equals(option.Label, Settings.Default.OpenAI_ImageSize, StringComparison.OrdinalIgnoreCase)) ?? sizeOptions[0];

            // Quality comes from the lesson media settings, not from the saved image quality.
            // Automatic runs never replace existing files and add no guidance.
            return new StoryboardGraphicBatchOptions
            {
                Size = size,
                Quality = new EnumOption<GeneratedImageQuality>
                    {
                        Label = LessonMediaSettings.GraphicsQualityLabel,
                        Value = LessonMediaSettings.GraphicsQuality
                    },
                ReplaceExisting = false,
                FitToGraphicDimensions = FitStoryboardGraphicsToDimensions,
                PromptGuidance = null
            };
        }

        /// <summary>
        /// Preselects the saved size, falling back to the first size, and the saved quality,
        /// falling back to High.
        /// </summary>
        private StoryboardGraphicBatchOptions? PromptForStoryboardGraphicBatchOptions()
        {
            var sizeOptions = new List<EnumOption<GeneratedImageSize>>
            {
                new() { Label = "Square (1024×1024)", Value = GeneratedImageSize.W1024xH1024 },
                new() { Label = "Landscape (1536×1024)", Value = GeneratedImageSize.W1536xH1024 },
                new() { Label = "Portrait (1024×1536)", Value = GeneratedImageSize.W1024xH1536 },
            };

            var qualityOptions = new List<EnumOption<GeneratedImageQuality>>
            {
                new() { Label = "Low", Value = GeneratedImageQuality.LowQuality },
                new() { Label = "Medium", Value = GeneratedImageQuality.MediumQuality },
                new() { Label = "High", Value = GeneratedImageQuality.High },
            };

            EnumOption<GeneratedImageSize>? selectedSize = sizeOptions.FirstOrDefault((EnumOption<GeneratedImageSize> option) =>
                string.Equals(option.Label, Settings.Default.OpenAI_ImageSize, StringComparison.OrdinalIgnoreCase))
                ?? sizeOptions.FirstOrDefault();
            EnumOption<GeneratedImageQuality>? selectedQuality = qualityOptions.FirstOrDefault((EnumOption<GeneratedImageQuality> option) =>
                string.Equals(option.Label, Settings.Default.OpenAI_ImageQuality, StringComparison.OrdinalIgnoreCase))
                ?? qualityOptions.FirstOrDefault((EnumOption<GeneratedImageQuality> option) => option.Value == GeneratedImageQuality.High);

            // A null result means the dialog was cancelled. Otherwise the two flags and the chosen
            // size and quality are written back and saved, so the next dialog starts from them.
            var options = StoryboardGraphicBatchOptionsDialog.Show(Window.GetWindow(this), selectedSize!, selectedQuality!, ReplaceExistingStoryboardGraphics, FitStoryboardGraphicsToDimensions);
            if (options == null)
                return null;

            ReplaceExistingStoryboardGraphics = options.ReplaceExisting;
            FitStoryboardGraphicsToDimensions = options.FitToGraphicDimensions;
            // Size and quality are saved through ToString but looked up by Label above. They
            // round-trip only when ToString returns the label.
            Settings.Default.OpenAI_ImageSize = options.Size?.ToString();
            Settings.Default.OpenAI_ImageQuality = options.Quality?.ToString();
            Settings.Default.Save();
            return options;
        }
        /// <summary>
        /// Converting to Pbgra32 gives the encoder one known pixel format. FileMode.Create
        /// overwrites any existing file at that path.
        /// </summary>
        private static void SaveBitmapImageAsPng(BitmapImage sourceImage, string fullPath)
        {
            BitmapSource source = new FormatConvertedBitmap(sourceImage, PixelFormats.Pbgra32, null, 0.0);
            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(source));
            using FileStream output = new FileStream(fullPath, FileMode.Create, FileAccess.Write, FileShare.None);
            encoder.Save(output);
        }
        /// <summary>
        /// Only the file-name part of the asset's filename is used, so any folder in it is ignored
        /// and the file is looked for in the media folder.
        /// </summary>
        private static string ResolveStoryboardGraphicAssignedPath(string mediaDirectory, AssetData? asset)
        {
            if (asset == null || string.IsNullOrWhiteSpace(mediaDirectory))
            {
                return string.Empty;
            }
            string filename = asset.Filename?.Trim() ?? string.Empty;
            if (string.IsNullOrWhiteSpace(filename))
            {
                return string.Empty;
            }
            string fileName = Path.GetFileName(filename);
            if (string.IsNullOrWhiteSpace(fileName))
            {
                return string.Empty;
            }
            return Path.Combine(mediaDirectory, fileName);
        }
        /// <summary>
        /// Changes the extension to .png and maps a scratch name back to its original name through
        /// GraphicFactoryPanel. Returns empty when no base name remains.
        /// </summary>
        private static string ResolveStoryboardGraphicOutputPath(string mediaDirectory, AssetData? asset)
        {
            string assignedPath = ResolveStoryboardGraphicAssignedPath(mediaDirectory, asset);
            if (string.IsNullOrWhiteSpace(assignedPath))
            {
                return string.Empty;
            }
            var assignedFilename = Path.GetFileName(assignedPath);
            var baseFilename = GraphicFactoryPanel.IsScratchFilename(assignedFilename)
                ? GraphicFactoryPanel.GetOriginalFilename(assignedFilename)
                : assignedFilename;
            string fileNameWithoutExtension = Path.GetFileNameWithoutExtension(baseFilename);
            if (string.IsNullOrWhiteSpace(fileNameWithoutExtension))
            {
                return string.Empty;
            }
            return Path.Combine(mediaDirectory, fileNameWithoutExtension + ".png");
        }
        /// <summary>
        /// Compares full paths without case after trimming trailing separators. A blank path on
        /// either side never matches.
        /// </summary>
        private static bool PathsMatch(string leftPath, string rightPath)
        {
            if (string.IsNullOrWhiteSpace(leftPath) || string.IsNullOrWhiteSpace(rightPath))
            {
                return false;
            }
            string leftFullPath = Path.GetFullPath(leftPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            string rightFullPath = Path.GetFullPath(rightPath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            return string.Equals(leftFullPath, rightFullPath, StringComparison.OrdinalIgnoreCase);
        }
        /// <summary>
        /// Tokens in MediaPath can be resolved only when a database is open, so a missing database
        /// gives an empty path.
        /// </summary>
        private static string ResolveMediaPath()
        {
            string rawMediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);
            if (string.IsNullOrWhiteSpace(rawMediaPath) || StateData.Database == null)
            {
                return string.Empty;
            }
            Detokenizer detokenizer = new Detokenizer(StateData.Database);
            return detokenizer.DetokenizePath(rawMediaPath);
        }

        /// <summary>
        /// Clears only the initialized flag, so the next OnStoryboardChanged initializes the
        /// service again.
        /// </summary>
        public void Reset()
        {
            this.ServiceInitialized = false;
        }

        /// <summary>
        /// Returns a Message response when no storyboard is open, when video media is missing or
        /// when the reply is CAN_NOT_FIND. Returns Storyboard with normalized JSON on success, and
        /// ValidationFailed after three invalid replies. Staleness and cancellation throw
        /// OperationCanceledException, and other errors are rewrapped.
        /// </summary>
        public async Task<StoryboardGenerationResponse> GenerateStoryboardAsync(string input, IEnumerable<UploadedAssistantFile>? refFiles)
        {
            if (StateData.Storyboard == null)
            {
                return new StoryboardGenerationResponse
                {
                    ResponseType = StoryboardGenerationResponseTypes.Message,
                    Message = "No Active Storyboard."
                };
            }

            if (!TryValidateVideoSequencerMedia(out var mediaValidationMessage))
            {
                return new StoryboardGenerationResponse
                {
                    ResponseType = StoryboardGenerationResponseTypes.Message,
                    Message = mediaValidationMessage
                };
            }

            // Begins an operation in the storyboard lane of the shared hub. After each reply,
            // op.IsCurrent is checked and the result is discarded once this operation is no longer
            // current.
            using var op = AiOperationHub.Instance.Begin("storyboard", _token);

            string? sbid = StateData.Storyboard.SBID;
            string? sbType = StateData.Storyboard.SBType;
            // Stamp made from the SBID and the type, for example SB12|quiz. If the open storyboard
            // or its type differs after a reply, generation is abandoned as stale.
            string stamp = sbid + "|" + sbType;

            try
            {

                // The current storyboard's JSON goes into the context alongside both layouts.
                var storyboardInstanceJson = StateData.Storyboard.ToJsonString();

                var context = new StoryboardContext(
                    input,
                    sbid,
                    sbType,
                    storyboardInstanceJson,
                    _storyboardLayout,
                    _commonLayout,
                    string.Empty
                    );

                // The model comes from the picker, or else from the first session model. The last
                // fallback applies only when that first entry is null.
                var model = ModelSelector.SelectedItem?.ToString() ?? SessionModelList.Models[0] ?? "gpt-5";

                string assistantText = "";
                var storyboardJson = "";
                var validationErrors = "";
                var warningText = string.Empty;
                Storyboard? storyboard = null;
                bool isValid = false;
                
                // At most three requests are made. A failed parse replaces the context's user
                // input with the error text, so the second and third requests carry those errors
                // instead of the original request.
                for (var attempt = 1; attempt <= 3 && !isValid; attempt++)
                {
                    op.Token.ThrowIfCancellationRequested();

                    assistantText = await _storyboardAssistantService.SendMessageAsync(
                        context,
                        refFiles,
                        model,
                        ReasoningLevel,
                        op.Token
                    );

                    // Only the warning from the last reply is kept, and it is returned with a
                    // successful storyboard.
                    warningText = _storyboardAssistantService?.LastWarningText ?? string.Empty;

                    if (!op.IsCurrent() || stamp != StateData.Storyboard?.SBID + "|" + StateData.Storyboard?.SBType)
                        throw new OperationCanceledException("Storyboard generation became stale (lane superseded).", op.Token);

                    // The exact reply CAN_NOT_FIND ends generation at once with a message, with no
                    // retries.
                    if (assistantText == "CAN_NOT_FIND")
                    {
                        return new StoryboardGenerationResponse
                        {
                            ResponseType = StoryboardGenerationResponseTypes.Message,
                            Message = "Can not find the requested information in the references."
                        };
                    }

                    // Strips the reply down to the text between its first and last brace.
                    storyboardJson = ExtractStoryboardJsonBlock(assistantText);

                    if (!string.IsNullOrEmpty(storyboardJson))
                    {
                        // On success the storyboard is serialized again, so the returned JSON is
                        // the parsed form with the forced SBID.
                        if (TryParseStoryboardJson(storyboardJson, sbid, out storyboard, out validationErrors))
                        {
                            // Parse warnings left in validationErrors on success are not returned.
                            isValid = storyboard != null;
                            if (isValid)
                                storyboardJson = storyboard.ToJsonString();
                        }
                        else
                        {
                            isValid = false;
                            storyboard = null;
                            context.UserInput = "Storyboard JSON parse/validation errors:\n" + validationErrors;
                            AddChatMessage("Validation failed. Sending back to assistant...", false);
                        }
                    }
                    else
                    {
                        isValid = false;
                        storyboard = null;
                        validationErrors = "Assistant returned empty storyboard JSON.";
                        context.UserInput = validationErrors;
                        AddChatMessage("Validation failed. Sending back to assistant...", false);
                    }
                }
                // Stale/cancelled operations must not return a plain error or touch chat.
                if (!op.IsCurrent() || stamp != StateData.Storyboard?.SBID + "|" + StateData.Storyboard?.SBType)
                    throw new OperationCanceledException("Storyboard generation became stale (lane superseded).", op.Token);

                // After three failures, the last JSON and the last error text are returned so the
                // caller can report them.
                if (isValid)
                {
                    return new StoryboardGenerationResponse
                    {
                        ResponseType = StoryboardGenerationResponseTypes.Storyboard,
                        StoryboardJson = storyboardJson ?? string.Empty,
                        Message = warningText
                    };
                }
                else
                {
                    return new StoryboardGenerationResponse
                    {
                        ResponseType = StoryboardGenerationResponseTypes.ValidationFailed,
                        StoryboardJson = storyboardJson ?? string.Empty,
                        Message = validationErrors ?? "Unknown validation error."
                    };
                }
            }
            catch (OperationCanceledException)
            {
                // Cancellation and staleness go to the caller unchanged.
                throw;
            }
            catch (Exception exp)
            {
                // Other errors are rewrapped with the same message and the original exception as
                // the inner one.
                throw new Exception(exp.Message, exp);
            }
        }

        /// <summary>
        /// Only shows a warning with the error text. The JSON itself is not displayed and nothing
        /// is applied.
        /// </summary>
        private void HandleStoryboardJsonValidationFailure(string storyboardJson, string validationErrors)
        {
            AiMessageBox.Show(
                Window.GetWindow(this),
                "The generated storyboard JSON is not valid and was not applied." +
                "\n\n" + (validationErrors ?? "(no details)"),
                "Storyboard JSON Validation Failed",
                MessageBoxButton.OK,
                MessageBoxImage.Warning);
        }

        /// <summary>
        /// Passes unless the layout declares a video sequencer. In that case the storyboard's media
        /// asset must resolve to an existing video.
        /// </summary>
        private bool TryValidateVideoSequencerMedia(out string message)
        {
            message = string.Empty;

            var layoutSummary = LayoutSummarizer.SummarizeStoryboardLayoutXml(_storyboardLayout);
            if (layoutSummary?.children?.hasVideoSequencer != true)
            {
                return true;
            }

            // The layout may name the media property. VideoFile is used when it does not.
            var mediaFilePropertyName = layoutSummary.children.mediaFilePropertyName;
            if (string.IsNullOrWhiteSpace(mediaFilePropertyName))
            {
                mediaFilePropertyName = "VideoFile";
            }

            if (VideoSequencerGenerationTool.TryResolveExistingVideoPath(
                StateData.Storyboard?.Properties?.GetAsset(mediaFilePropertyName, null),
                out _))
            {
                return true;
            }

            message = "This storyboard uses a Video Sequencer and requires an existing video file. Select or import a video for this storyboard, then try generating it again.";
            return false;
        }

        /// <summary>
        /// Does nothing when editing is not allowed or when no lesson or storyboard is open. Parses
        /// the JSON again, keeps the open storyboard's SBID, places the result in the lesson and
        /// raises DataChanged with clones from before and after.
        /// </summary>
        private void UpdateStoryboardFromJson(string storyboardJson)
        {
            if (!StateData.CanEditLesson)
                return;

            if (StateData.Lesson == null)
                return;

            if (StateData.Storyboard == null)
                return;

            try
            {
                var oldStoryboard = (Storyboard)StateData.Storyboard.Clone();

                var storyboardId = "";
                List<string> errors;
                Storyboard? storyboard;
                try
                {
                    // A parse exception or a null result shows the validation warning and leaves
                    // the storyboard untouched.
                    storyboard = Storyboard.FromJson(storyboardJson, out errors);
                }
                catch (Exception ex)
                {
                    HandleStoryboardJsonValidationFailure(storyboardJson, ex.Message);
                    return;
                }

                if (storyboard == null)
                {
                    HandleStoryboardJsonValidationFailure(storyboardJson, "Storyboard is invalid.");
                    return;
                }

                storyboardId = storyboard.SBID;

                // Lock SBID to the one we intended (pre-AI)
                if (storyboardId != oldStoryboard.SBID)
                {
                    // Cloning with the old SBID gives the result the open storyboard's identity.
                    storyboard = storyboard.Clone(oldStoryboard.SBID);
                }

                // The result goes into the lesson only when its SBID is already listed there.
                // StateData.Storyboard is swapped only when the parsed SBID matched the open one.
                if (StateData.Lesson.Storyboards.Contains(storyboard.SBID))
                {
                    StateData.Lesson.Storyboards.Add(storyboard);

                    if (StateData.Storyboard != null)
                    {
                        if (StateData.Storyboard != null && StateData.Storyboard.SBID == storyboardId)
                        {
                            StateData.Storyboard = storyboard;
                        }
                    }
                }

                // The after snapshot is cloned from whatever storyboard is open now.
                var newStoryboard = (Storyboard)StateData.Storyboard.Clone();

                DataChanged?.Invoke(this, new DataChangedEventArgs("Storyboard", newStoryboard, oldStoryboard, Impression.Components.DataChangeTypes.List, null, null));
            }
            catch (Exception ex)
            {
                AiMessageBox.Show(this, "UpdateStoryboardFromJson Error\n\n" + ex.Message, "Storyboard Update Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Removes Markdown fences and carriage returns, then keeps the text from the first { to
        /// the last }. Example: the text "Here it is", a fenced {"a":1} and "Done" becomes {"a":1}.
        /// Text with no braces comes back trimmed and then fails parsing.
        /// </summary>
        private string ExtractStoryboardJsonBlock(string input)
        {
            if (string.IsNullOrWhiteSpace(input))
                return string.Empty;

            // 1. Remove Markdown fences
            var cleaned = input
                .Replace("```json", "")
                .Replace("```", "")
                .Replace("\r", "")
                .Trim();

            // 2. If the model prefixed junk (“here is the storyboard”), find the first '{'.
            var firstBrace = cleaned.IndexOf('{');
            // When firstBrace is 0 the text already starts at the brace, and -1 means no brace was
            // found, so nothing is cut in either case.
            if (firstBrace > 0)
            {
                cleaned = cleaned.Substring(firstBrace).Trim();
            }

            // 3. If anything after the last '}', trim it.
            var lastBrace = cleaned.LastIndexOf('}');
            // Cut only when something follows the last brace.
            if (lastBrace >= 0 && lastBrace < (cleaned.Length - 1))
            {
                cleaned = cleaned.Substring(0, lastBrace + 1).Trim();
            }

            return cleaned;
        }

        /// <summary>
        /// Entry point that starts at recursion depth 0.
        /// </summary>
        private static bool TryParseStoryboardJson(
            string? json,
            string? expectedSbid,
            out Storyboard? storyboard,
            out string errors)
        {
            return TryParseStoryboardJson(json, expectedSbid, out storyboard, out errors, recursionDepth: 0);
        }

        /// <summary>
        /// Forces the expected SBID into the JSON, parses it and confirms the SBID. The error list
        /// from FromJson counts as warnings: the method returns true but passes them back in
        /// errors.
        /// </summary>
        private static bool TryParseStoryboardJson(
            string? json,
            string? expectedSbid,
            out Storyboard? storyboard,
            out string errors,
            int recursionDepth)
        {
            storyboard = null;
            errors = string.Empty;

            if (string.IsNullOrWhiteSpace(json))
            {
                errors = "Storyboard JSON was empty.";
                return false;
            }

            try
            {
                // Force expected SBID before parse/validate.
                if (!string.IsNullOrWhiteSpace(expectedSbid))
                {
                    // When the SBID had to change, parsing reruns once on the corrected text. At
                    // depth 1 no further rerun happens.
                    var corrected = ForceStoryboardSbid(json, expectedSbid, out bool changed);

                    // If we had to change it, re-run parse with the corrected payload.
                    if (changed && recursionDepth < 1)
                        return TryParseStoryboardJson(corrected, expectedSbid, out storyboard, out errors, recursionDepth + 1);

                    json = corrected;
                }

                // Returns false when FromJson gives a null storyboard.
                storyboard = Storyboard.FromJson(json, out List<string>? parseErrors);

                if (storyboard == null)
                {
                    errors = "Storyboard JSON parsed to null storyboard.";
                    return false;
                }

                // Enforce expected SBID (belt and suspenders).
                if (!string.IsNullOrWhiteSpace(expectedSbid) &&
                    !string.Equals(storyboard.SBID, expectedSbid, StringComparison.OrdinalIgnoreCase))
                {
                    // Returns false, and errors names both the expected SBID and the one that was
                    // found.
                    errors = $"SBID changed. Expected '{expectedSbid}' but got '{storyboard.SBID}'.";
                    return false;
                }

                // Warnings from FromJson are reported but do not fail the parse.
                if (parseErrors != null && parseErrors.Count > 0)
                {
                    // Joined one per line. GenerateStoryboardAsync ignores these on a true result.
                    errors = string.Join("\n", parseErrors);
                }

                return true;
            }
            catch (Exception ex)
            {
                errors = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Checks only the root object's first property named sbid, in any casing. A different
        /// value is replaced and a missing one is added as SBID. Example: {"sbid":"A"} with B
        /// expected gives {"sbid":"B"} and changed true. Input that is not a JSON object comes back
        /// unchanged with changed false.
        /// </summary>
        private static string ForceStoryboardSbid(string json, string expectedSbid, out bool changed)
        {
            changed = false;

            try
            {
                var root = JObject.Parse(json);

                // Handle both camelCase and PascalCase property names.
                var sbidProp = root.Properties().FirstOrDefault(p =>
                    string.Equals(p.Name, "sbid", StringComparison.OrdinalIgnoreCase) ||
                    string.Equals(p.Name, "SBID", StringComparison.OrdinalIgnoreCase));

                if (sbidProp != null)
                {
                    var current = sbidProp.Value?.ToString() ?? "";
                    if (!string.Equals(current, expectedSbid, StringComparison.OrdinalIgnoreCase))
                    {
                        sbidProp.Value = expectedSbid;
                        changed = true;
                    }
                }
                else
                {
                    // Add if missing
                    root["SBID"] = expectedSbid;
                    // Added under the uppercase name SBID.
                    changed = true;
                }

                // Serialized without indentation.
                return root.ToString(Formatting.None);
            }
            catch
            {
                // If the payload isn’t valid JSON, just return original and let downstream throw.
                changed = false;
                return json;
            }
        }

        /// <summary>
        /// Decodes HTML entities such as &amp;lt; before parsing. If the decoded text is not valid
        /// XML, the raw text is parsed instead, and that throws if it is invalid too. An sbType
        /// attribute is then added to the root, and Add throws if the root already has one.
        /// </summary>
        private string AddStoryboardTypeToLayout(string layout, string sbType)
        {
            if (string.IsNullOrWhiteSpace(layout))
                throw new ArgumentException("layout cannot be null or empty.");
            
            var layoutXml = WebUtility.HtmlDecode(layout);

            XElement? root = null;
            try
            {
                root = XElement.Parse(layoutXml);
            }
            catch (Exception ex)
            {
                Console.WriteLine($"Error parsing layout XML for sbType '{sbType}': {ex.Message}");
                root = XElement.Parse(layout);
            }

            if (root == null)
                throw new ArgumentException("Invalid layout XML provided.");

            // Use attribute presence (even if empty string) as the flag.
            root.Add(new XAttribute("sbType", sbType));

            // The root is returned as XML text with the new attribute included.
            return root.ToString();
        }


        #region Chat

        /// <summary>
        /// Builds a row with an icon and a read-only wrapping TextBox, which leaves the text
        /// selectable, inside a rounded border. User messages get the shaded bubble. Marks the chat
        /// as non-empty and scrolls to the end.
        /// </summary>
        private void AddChatMessage(string message, bool isUserMessage)
        {
            var row = new Grid
            {
                HorizontalAlignment = HorizontalAlignment.Stretch
            };
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            row.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

            // Icons load from pack URIs in this assembly's resources.
            var iconImage = new Image
            {
                Width = 16,
                Height = 16,
                Stretch = Stretch.Uniform,
                Margin = new Thickness(0, 1, 10, 0),
                VerticalAlignment = VerticalAlignment.Top,
                Source = new BitmapImage(new Uri(
                    isUserMessage
                        ? "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_user.png"
                        : "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_bot.png",
                    UriKind.Absolute))
            };
            Grid.SetColumn(iconImage, 0);
            row.Children.Add(iconImage);

            // Null messages are shown as empty text.
            var messageTextBox = new TextBox
            {
                Text = message ?? string.Empty,
                TextWrapping = TextWrapping.Wrap,
                AcceptsReturn = true,
                IsReadOnly = true,
                IsReadOnlyCaretVisible = false,
                BorderThickness = new Thickness(0),
                Background = Brushes.Transparent,
                Padding = new Thickness(0),
                HorizontalAlignment = HorizontalAlignment.Left,
                TextAlignment = TextAlignment.Left,
                HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
                VerticalScrollBarVisibility = ScrollBarVisibility.Disabled
            };
            Grid.SetColumn(messageTextBox, 1);
            row.Children.Add(messageTextBox);

            var wrapper = new Border
            {
                Child = row,
                Padding = new Thickness(10, 8, 10, 8),
                Margin = new Thickness(0, 3, 0, 3),
                CornerRadius = new CornerRadius(8),
                Background = isUserMessage ? UserBubbleBrush : Brushes.Transparent
            };

            ChatPanel.Children.Add(wrapper);
            HasConversation = true;

            ChatScrollViewer.ScrollToEnd();
        }

        // Appends a row listing the references used for the last response.
        private void AddSourcesRow(ReferenceUseReport? report)
        {
            // A null report adds nothing.
            if (report == null) return;
            ChatPanel.Children.Add(ReferenceSourcesView.CreateChatRow(report));
            HasConversation = true;
            ChatScrollViewer.ScrollToEnd();
        }

        private bool _hasConversation;
        /// <summary>
        /// The setter also notifies IsChatEmpty, which is its negation.
        /// </summary>
        public bool HasConversation
        {
            get => _hasConversation;
            private set
            {
                if (_hasConversation == value) return;
                _hasConversation = value;
                NotifyPropertyChanged(nameof(HasConversation));
                NotifyPropertyChanged(nameof(IsChatEmpty));
            }
        }
        public bool IsChatEmpty => !_hasConversation;

        // Frozen shared brush for the user message bubbles.
        private static readonly System.Windows.Media.Brush UserBubbleBrush = CreateFrozenBrush(234, 241, 243);

        /// <summary>
        /// Freezing makes the brush immutable, so one instance can serve every bubble and can be
        /// used from any thread.
        /// </summary>
        private static System.Windows.Media.Brush CreateFrozenBrush(byte r, byte g, byte b)
        {
            var brush = new System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(r, g, b));
            brush.Freeze();
            return brush;
        }

        /// <summary>
        /// Removes every row, source rows included, scrolls to the top and marks the chat as empty.
        /// </summary>
        private void ClearChat()
        {
            ChatPanel.Children.Clear();
            ChatScrollViewer.ScrollToTop();
            HasConversation = false;
        }

        #endregion
    }
}
