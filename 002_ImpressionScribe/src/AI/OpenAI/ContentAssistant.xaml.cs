/*
 * Hosts the AI content tools for the field currently being edited: text generation, image
 * generation, text-to-speech audio, and caption files for audio or video. A host calls LoadContext
 * with the property name, its persisted properties collection and the editing control. That call
 * picks the view state, reads the field's metadata and rich-text flag from the layout XML, and
 * checks for an existing graphic. Each generate handler builds a prompt and calls the session's
 * services inside a named AiOperationHub lane. Starting one lane cancels the others, and a context
 * stamp taken before the call is compared afterwards so that stale results are dropped. Accepting,
 * or finishing a caption or speech job, writes into the collection, refreshes the source control
 * and raises DataChanged with the old and new values.
 */
using ImpressionCanvas;
using Impression.Components;
using Impression.Editors.DataEditors;
using Impression.Editors.DataEditors.UserControls;
using Impression.Persistence;
using Microsoft.Win32;
using OpenAI.Audio;
using OpenAI.Images;
using OpenAI.Responses;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Media;
using System.Xml;

namespace ImpressionScribe.AI.OpenAI
{
    public partial class ContentAssistant : UserControl, INotifyPropertyChanged
    {

        /// <summary>
        /// Holds the inner XML of the selected property's "meta" node, or a fixed instruction for
        /// the common properties panel. When it is not blank, it is placed first in the text
        /// prompt. ClearContext and LoadContext reset it to empty.
        /// </summary>
        private string _meta = string.Empty;

        /// <summary>
        /// Layout XML for the current storyboard type, read from the project templates. The
        /// constructor and LoadContext refresh it. LoadContext and GetLabelForPropertyName parse
        /// it, and when it is non-blank the text prompt tells the model to call the layout info
        /// functions.
        /// </summary>
        private string _layout = string.Empty;

        /// <summary>
        /// Selects the active generator and decides which branch CanAccept and OnAcceptClick use.
        /// It stays Unknown when LoadContext finds no matching control type.
        /// </summary>
        private ViewStates _viewState = ViewStates.Unknown;

        /// <summary>
        /// WPF runs OnSessionChanged only when the effective value changes. Assigning a new session
        /// therefore rebuilds every service field and then raises ClientReady.
        /// </summary>
        public static readonly DependencyProperty SessionProperty =
            DependencyProperty.Register(nameof(Session), typeof(IAiSession), typeof(ContentAssistant), new FrameworkPropertyMetadata(null, OnSessionChanged));

        /// <summary>
        /// Raised after each session change, including a change to null. It is raised even when
        /// service construction failed, because SetSession catches its own exceptions and reports
        /// them.
        /// </summary>
        public event EventHandler ClientReady;

        /// <summary>
        /// The service fields stay null until a session is set and are reset to null when the
        /// session is cleared. The generate methods use them without null checks, so a session must
        /// be assigned before any generation starts.
        /// </summary>
        private GraphicPromptResolverService _graphicPromptResolverService;
        private ChatService _chatService;
        private IAiImageService _imageService;
        private IAiTranscriptionService _transcriptionService;
        private IAiSpeechService _speechService;

        /// <summary>
        /// Bound list of uploaded reference files. Its change callback copies the reference into
        /// _referenceFiles, and text generation sends the entries whose IsSelected is true.
        /// </summary>
        public static readonly DependencyProperty ReferenceFilesProperty =
            DependencyProperty.Register(nameof(ReferenceFiles), typeof(List<UploadedAssistantFile>), typeof(ContentAssistant), new FrameworkPropertyMetadata(null, OnReferenceFilesChanged));

        /// <summary>
        /// Starts as an empty list so that text generation's Where filter works before any binding
        /// sets ReferenceFiles. After the callback runs, this field points to the same list
        /// instance as the dependency property.
        /// </summary>
        private List<UploadedAssistantFile> _referenceFiles = new List<UploadedAssistantFile>();

        public List<UploadedAssistantFile> ReferenceFiles
        {

            get => (List<UploadedAssistantFile>)GetValue(ReferenceFilesProperty);

            set => SetValue(ReferenceFilesProperty, value);

        }
        private TextAssistantService _textAssistantService;

        /// <summary>
        /// Outer cancellation token. Every lane operation begins with it, and the graphic run links
        /// its own source to it. It defaults to None, so only lane or graphic cancellation stops
        /// work.
        /// </summary>
        public CancellationToken Token { get; set; } = CancellationToken.None;

        private bool _isProcessing;

        /// <summary>
        /// Shown while work runs. Each generator sets it to true and clears it in a finally block
        /// or on both result paths.
        /// </summary>
        public bool IsProcessing
        {

            get => _isProcessing;

            set { _isProcessing = value; this.NotifyPropertyChanged(nameof(IsProcessing)); }

        }

        private string _processingStatus = string.Empty;

        public string ProcessingStatus
        {

            get => _processingStatus;

            set { _processingStatus = value; this.NotifyPropertyChanged(nameof(ProcessingStatus)); }

        }

        /// <summary>
        /// Passed with each text request to SendMessageAndRunAsync. It defaults to Medium.
        /// </summary>
        public ResponseReasoningEffortLevel ReasoningLevel { get; set; } = ResponseReasoningEffortLevel.Medium;

        /// <summary>
        /// The following context fields are filled by LoadContext. The control-typed ones come from
        /// casts of the same control object, so at most the matching types are non-null. They
        /// decide which control gets refreshed after content is applied.
        /// </summary>
        private Impression.Persistence.PersistedPropertiesCollection _activePPC;

        private string _activePropertyName;

        private string _activePropertyLabel;

        private ILayoutControl _layoutControl;

        private IMediaSequencerControl _mediaSequencerControl;

        private RemediationAndFeedbackPanel _remediationAndFeedbackPanel;

        private CommonPropertiesPanel _commonPropertiesPanel;

        private ICanvasElement _canvasElementControl;

        /// <summary>
        /// Non-null only while a graphic run is active. The run that created it owns it.
        /// CancelGraphicGeneration sets it to null before cancelling, so the old run's finally
        /// block can see that it is no longer the owner.
        /// </summary>
        private System.Threading.CancellationTokenSource _graphicGenerationCancellation;

        /// <summary>
        /// True when the layout marks the field as rich text. It switches the prompt's closing
        /// instruction to HTML output and is passed to InitializeTextAssistantAsync.
        /// </summary>
        private bool _expectsHtml;

        private FlowDocument _generatedTextPreviewDocument;

        /// <summary>
        /// The preview is shown only when the field expects HTML and this flag is also true.
        /// UpdateGeneratedTextPreview sets it to false.
        /// </summary>
        private bool _canRenderGeneratedTextPreview;

        public IAiSession Session
        {

            get { return (IAiSession)GetValue(SessionProperty); }

            set { SetValue(SessionProperty, value); }

        }

        /// <summary>
        /// The cast assumes the property is registered only on ContentAssistant. Services are
        /// rebuilt before ClientReady is raised, so handlers of that event see the new services.
        /// </summary>
        private static void OnSessionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {

            var control = d as ContentAssistant;

            control.SetSession();
            control.ClientReady?.Invoke(control, EventArgs.Empty);

        }

        /// <summary>
        /// A null session clears all six services and returns. Otherwise the text assistant, a chat
        /// service with a fixed model name and the prompt resolver are built from the session, and
        /// the image, transcription and speech services are taken from it. If a constructor throws
        /// partway through, the fields assigned before it keep their new values and the rest keep
        /// their old ones. An ArgumentException shows its own message; any other exception is shown
        /// with a generic prefix.
        /// </summary>
        private void SetSession()
        {

            try
            {

                if (Session == null)
                {

                    _textAssistantService = null;
                    _chatService = null;
                    _imageService = null;
                    _transcriptionService = null;
                    _speechService = null;
                    _graphicPromptResolverService = null;
                    return;

                }

                _textAssistantService = new TextAssistantService(Session, null);
                _chatService = new ChatService(Session, "gpt-4o");
                _imageService = Session.Images;
                _transcriptionService = Session.Transcription;
                _speechService = Session.Speech;
                _graphicPromptResolverService = new GraphicPromptResolverService(Session);
            }
            catch (ArgumentException ex)
            {

                AiMessageBox.Show(this, ex.Message, "Service Failed", MessageBoxButton.OK);

            }
            catch (Exception ex)
            {

                AiMessageBox.Show(this, "Failed to initialize AI services.\n\n" + ex.Message, "Service Failed", MessageBoxButton.OK);

            }

        }

        private static void OnReferenceFilesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {

            var control = d as ContentAssistant;

            control.SetReferenceFiles();

        }

        /// <summary>
        /// Copies the reference rather than the contents, so later changes to the bound list are
        /// seen by text generation.
        /// </summary>
        private void SetReferenceFiles()
        {

            _referenceFiles = ReferenceFiles;

        }


        public ViewStates ViewState
        {

            get => _viewState;

            // Notifies only on an actual change, so setting the same state again raises no event.
            set
            {

                if (_viewState != value)
                {

                    _viewState = value;
                    NotifyPropertyChanged(nameof(ViewState));

                }

            }

        }

        public Impression.Persistence.PersistedPropertiesCollection ActivePPC
        {

            get => _activePPC;

            set { _activePPC = value; NotifyPropertyChanged(nameof(ActivePPC)); }

        }

        public string ActivePropertyName
        {

            get => _activePropertyName;

            set { _activePropertyName = value; NotifyPropertyChanged(nameof(ActivePropertyName)); }

        }

        public string ActivePropertyLabel

        {

            get => _activePropertyLabel;

            set { _activePropertyLabel = value; NotifyPropertyChanged(nameof(ActivePropertyLabel)); }

        }

        /// <summary>
        /// Nine placeholder prompts for the text input. PromptIntroduction picks one of them.
        /// </summary>
        private readonly string[] _promptSuggestions = {
            "Tell me what you need.",
            "What can I help you with?",
            "Enter a topic and I’ll create the content.",
            "What should this field say?",
            "Give me a subject, and I’ll do the rest.",
            "What text do you need here?",
            "Type your idea and I’ll help shape it.",
            "What should the learner read here?",
            "Describe your goal and I’ll write it for you." };

        /// <summary>
        /// A new Random is created on each read, and Next(9) returns an index from 0 to 8. Each
        /// read can therefore yield a different prompt, and a binding keeps whatever value it read
        /// last.
        /// </summary>
        public string PromptIntroduction
        {

            get
            {

                Random rnd = new Random();

                return _promptSuggestions[rnd.Next(_promptSuggestions.Length)];

            }

        }

        private string _generatedText = string.Empty;

        /// <summary>
        /// Gets the AI or user generated text used to populate a field.
        /// </summary>
        public string GeneratedText
        {

            get => _generatedText;

            // CanAccept is raised as well, because in the text view it depends on this value. The
            // setter also collapses the preview before notifying.
            set
            {

                _generatedText = value;
                UpdateGeneratedTextPreview();
                NotifyPropertyChanged(nameof(GeneratedText));
                NotifyPropertyChanged(nameof(CanAccept));

            }

        }

        /// <summary>
        /// Gets the rendered preview of the generated text.
        /// </summary>
        public FlowDocument GeneratedTextPreviewDocument
        {

            get => _generatedTextPreviewDocument;

            private set
            {

                _generatedTextPreviewDocument = value;
                NotifyPropertyChanged(nameof(GeneratedTextPreviewDocument));

            }

        }

        /// <summary>
        /// Gets whether the rendered preview of the generated text is shown.
        /// </summary>
        public Visibility GeneratedTextPreviewVisibility =>
            _expectsHtml && _canRenderGeneratedTextPreview ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// Gets whether the editable source of the generated text is shown.
        /// </summary>
        public Visibility GeneratedTextSourceVisibility =>
            _expectsHtml && _canRenderGeneratedTextPreview ? Visibility.Collapsed : Visibility.Visible;

        /// <summary>
        /// Clears the render flag and the preview document, then notifies both visibility
        /// properties so their bindings recompute. After this call the preview is collapsed and the
        /// source editor is visible.
        /// </summary>
        private void UpdateGeneratedTextPreview()
        {

            _canRenderGeneratedTextPreview = false;
            GeneratedTextPreviewDocument = null;
            NotifyPropertyChanged(nameof(GeneratedTextPreviewVisibility));
            NotifyPropertyChanged(nameof(GeneratedTextSourceVisibility));

        }

        /// <summary>
        /// Applies the project's default font to the result box and multiplies the size by 1.33.
        /// For example, the 14-point fallback becomes 18.62. InitializeComponent must run first,
        /// because ResultText is created there.
        /// </summary>
        private void InitializeGeneratedTextFont()
        {

            var font = GetDefaultGeneratedTextFont();

            ResultText.FontFamily = new FontFamily(font.FamilyName);
            ResultText.FontSize = font.EmSize * 1.33;
            ResultText.FontWeight = font.Bold ? FontWeights.Bold : FontWeights.Normal;
            ResultText.FontStyle = font.Italic ? FontStyles.Italic : FontStyles.Normal;

        }

        /// <summary>
        /// Reads "DefaultFont" from the project media properties. When that entry is absent it
        /// falls back to Arial 14, normal weight, style and stretch.
        /// </summary>
        private static FontData GetDefaultGeneratedTextFont()
        {

            return ProjectProperties.Media.GetFont("DefaultFont", new FontData("Arial", 14d, FontData.FontWeights.Normal, FontData.FontStyles.Normal, FontData.FontStretches.Normal, null, false));

        }

        /// <summary>
        /// Text generation adds the summary of the last reference report here, and ClearSources
        /// empties it. Its setter raises no change notification.
        /// </summary>
        private ObservableCollection<string> _citations = new ObservableCollection<string>();

        /// <summary>
        /// Gets the referenced sources used to generate the text.
        /// </summary>
        public ObservableCollection<string> Citations
        {

            get => _citations;
        
            set => _citations = value;
        
        }

        /// <summary>
        /// Requested number of images per run. GenerateGraphicProperty treats zero or negative
        /// values as 1.
        /// </summary>
        private int _imageCount = 1;

        public int ImageCount { get => _imageCount; set => _imageCount = value; }

        private string _graphicDescription = string.Empty;

        private string _imageFilename = string.Empty;

        /// <summary>
        /// Ten placeholder prompts for the graphic description. GraphicPromptSuggestions picks one
        /// at random on each read.
        /// </summary>
        private readonly string[] _graphicPromptSuggestions = {
            "What should the image show?",
            "Describe the graphic you need.",
            "Enter a concept and I’ll generate a picture.",
            "What kind of visual would help here?",
            "Need a graphic? Tell me the scene or object.",
            "What should the learner see here?",
            "Type a description and I’ll create the image.",
            "What's the visual idea for this section?",
            "Describe the look or subject you want.",
            "What would make this content more visual?"
        };

        public string GraphicPromptSuggestions
        {

            get
            {

                Random rnd = new Random();

                return _graphicPromptSuggestions[rnd.Next(_graphicPromptSuggestions.Length)];

            }

        }

        /// <summary>
        /// Set by LoadContext in the graphic view. It is true only when the media folder and the
        /// field's current image file both exist on disk.
        /// </summary>
        private bool _graphicExists;

        /// <summary>
        /// Gets whether the graphic file of the selected field already exists.
        /// </summary>
        public bool GraphicExists
        {

            get => _graphicExists;

            private set
            {

                _graphicExists = value;
                NotifyPropertyChanged(nameof(GraphicExists));


            }
        }

        public string GraphicDescription
        {

            get => _graphicDescription;

            set
            {

                _graphicDescription = value;
                NotifyPropertyChanged(nameof(GraphicDescription));

            }

        }

        /// <summary>
        /// Every image from the latest graphic run. It is cleared at the start of each run and in
        /// LoadContext.
        /// </summary>
        public ObservableCollection<GeneratedImageResult> GeneratedImages { get; } = new ObservableCollection<GeneratedImageResult>();

        private GeneratedImageResult _selectedImage;

        /// <summary>
        /// Gets or sets the selected image result.
        /// </summary>
        public GeneratedImageResult SelectedImage
        {

            get => _selectedImage;

            set
            {

                // CanAccept is re-raised because the graphic view can be accepted only once an
                // image with PNG bytes is selected.
                _selectedImage = value;
                NotifyPropertyChanged(nameof(SelectedImage));
                NotifyPropertyChanged(nameof(CanAccept));

            }
        }

        /// <summary>
        /// Gets or sets the filename for the generated image.
        /// </summary>
        public string ImageFilename
        {

            get => _imageFilename;

            set
            {

                // CanAccept also depends on this filename in the graphic view. The saved file
                // always gets a .png extension, whatever extension this value has.
                _imageFilename = value;
                NotifyPropertyChanged(nameof(ImageFilename));
                NotifyPropertyChanged(nameof(CanAccept));

            }

        }

        /// <summary>
        /// Display names paired with speech voices. OnConvertTextToSpeech reads the voice combo
        /// box's SelectedItem as one of these entries.
        /// </summary>
        public List<VoiceOption> Voices { get; } = new List<VoiceOption>
        {
            new VoiceOption { DisplayName = "Nova (Default Female)", Voice = GeneratedSpeechVoice.Nova },
            new VoiceOption { DisplayName = "Shimmer", Voice = GeneratedSpeechVoice.Shimmer },
            new VoiceOption { DisplayName = "Echo", Voice = GeneratedSpeechVoice.Echo },
            new VoiceOption { DisplayName = "Onyx", Voice = GeneratedSpeechVoice.Onyx },
            new VoiceOption { DisplayName = "Fable", Voice = GeneratedSpeechVoice.Fable },
            new VoiceOption { DisplayName = "Alloy", Voice = GeneratedSpeechVoice.Alloy},
            new VoiceOption { DisplayName = "Ash", Voice = GeneratedSpeechVoice.Ash },
            new VoiceOption { DisplayName = "Sage", Voice = GeneratedSpeechVoice.Sage },
            new VoiceOption { DisplayName = "Verse", Voice = GeneratedSpeechVoice.Verse },
            new VoiceOption { DisplayName = "Ballad", Voice = GeneratedSpeechVoice.Ballad },
            new VoiceOption { DisplayName = "Coral", Voice = GeneratedSpeechVoice.Coral }
        };

        /// <summary>
        /// Gets or sets the available image size options.
        /// </summary>
        public List<EnumOption<GeneratedImageSize>> ImageSizeOptions { get; set; }

        /// <summary>
        /// Gets or sets the available image quality options.
        /// </summary>
        public List<EnumOption<GeneratedImageQuality>> ImageQualityOptions { get; set; }

        /// <summary>
        /// Gets or sets the available image style options.
        /// </summary>
        public List<EnumOption<GeneratedImageStyle>> ImageStyleOptions { get; set; }

        private EnumOption<GeneratedImageSize> _selectedImageSize;

        private EnumOption<GeneratedImageQuality> _selectedQuality;

        private EnumOption<GeneratedImageStyle> _selectedStyle;

        /// <summary>
        /// Defaults to true, so when the asset has positive media dimensions the generated image is
        /// fitted to them.
        /// </summary>
        private bool _fitGeneratedImageToAssetDimensions = true;

        private Visibility _graphicFitOptionVisibility = Visibility.Collapsed;

        /// <summary>
        /// Gets or sets whether generated graphics should fit the selected asset dimensions.
        /// </summary>
        public bool FitGeneratedImageToAssetDimensions
        {

            get => _fitGeneratedImageToAssetDimensions;

            set
            {

                if (_fitGeneratedImageToAssetDimensions == value)
                    return;

                _fitGeneratedImageToAssetDimensions = value;
                NotifyPropertyChanged(nameof(FitGeneratedImageToAssetDimensions));

            }

        }

        /// <summary>
        /// Gets whether the fit-to-asset generation option should be shown.
        /// </summary>
        public Visibility GraphicFitOptionVisibility
        {

            get => _graphicFitOptionVisibility;

            private set
            {

                if (_graphicFitOptionVisibility == value)
                    return;

                _graphicFitOptionVisibility = value;
                NotifyPropertyChanged(nameof(GraphicFitOptionVisibility));

            }

        }

        /// <summary>
        /// Visible only when the control is a GraphicPicker with ShowDimensions set. A null
        /// control, or any other control type, collapses the option.
        /// </summary>
        private void UpdateGraphicFitOptionVisibility(object control)
        {

            var graphicPicker = control as GraphicPicker;
            GraphicFitOptionVisibility = graphicPicker != null && graphicPicker.ShowDimensions
                ? Visibility.Visible
                : Visibility.Collapsed;

        }

        /// <summary>
        /// Gets or sets the currently selected image size.
        /// </summary>
        public EnumOption<GeneratedImageSize> SelectedImageSize
        {

            get => _selectedImageSize;

            // Stores the option's ToString text in user settings and saves on every assignment.
            // The restore in the constructor therefore also rewrites the settings once.
            set
            {

                _selectedImageSize = value;
                Properties.Settings.Default.OpenAI_ImageSize = value?.ToString();
                Properties.Settings.Default.Save();

            }

        }

        /// <summary>
        /// Gets or sets the currently selected image quality.
        /// </summary>
        public EnumOption<GeneratedImageQuality> SelectedQuality
        {

            get => _selectedQuality;

            // Persisted in the same way as the image size. The saved string is matched against
            // option labels when the control is next constructed.
            set
            {

                _selectedQuality = value;
                Properties.Settings.Default.OpenAI_ImageQuality = value?.ToString();
                Properties.Settings.Default.Save();

            }

        }

        /// <summary>
        /// Gets or sets the currently selected image style.
        /// </summary>
        public EnumOption<GeneratedImageStyle> SelectedStyle
        {

            get => _selectedStyle;

            // Persisted like the other image options. A null value stores a null setting.
            set
            {

                _selectedStyle = value;
                Properties.Settings.Default.OpenAI_ImageStyle = value?.ToString();
                Properties.Settings.Default.Save();

            }

        }

        /// <summary>
        /// Raised after content is written into the active collection. It carries the property key,
        /// a clone of the new value, the old value and a change type, so the host can record or
        /// propagate the edit.
        /// </summary>
        public event DataChangedEventHandler DataChanged;

        /// <summary>
        /// Creates a new instance of the <c>ContentAssistant</c> user control.
        /// </summary>
        public ContentAssistant()
        {
            
            // InitializeComponent must come first so that the named elements exist before the font
            // is applied. Setting DataContext to the control itself lets the XAML bind directly to
            // these properties.
            InitializeComponent();
            InitializeGeneratedTextFont();
            DataContext = this;

            // This section ensures that if controls are not selected, it can know what xml editing it is working on
            var sbType = StateData.Storyboard?.SBType ?? "unknown";
            // When no storyboard is loaded, "unknown" is used as the type, and the layout is
            // whatever template that key returns.
            var common = ProjectProperties.Templates.GetPPC(sbType, new Impression.Persistence.PersistedPropertiesCollection("properties"));

            _layout = common.GetString("layout", string.Empty);

            // Builds the option lists and restores the saved selections. The Selected* properties
            // are non-null from here on, which the graphic request relies on.
            InitializeImageOptions();
        
        }

        /// <summary>
        /// Clears any loaded editing context
        /// </summary>
        public void ClearContext()
        {
            // Cancels a running graphic without showing a message, then every content lane. That
            // includes "content:audio", which CancelOtherContentLanes does not list.
            CancelGraphicGeneration(showMessage: false);

            AiOperationHub.Instance.CancelLane("content:text");
            AiOperationHub.Instance.CancelLane("content:graphic");
            AiOperationHub.Instance.CancelLane("content:audio");
            AiOperationHub.Instance.CancelLane("content:audio:tts");
            AiOperationHub.Instance.CancelLane("content:captions:audio");
            AiOperationHub.Instance.CancelLane("content:captions:video");

            ActivePPC = null;
            ActivePropertyName = null;
            ActivePropertyLabel = null;
            _meta = string.Empty;
            _expectsHtml = false;
            GraphicFitOptionVisibility = Visibility.Collapsed;
            // GeneratedText is reset before the preview update, and the user's typed subject and
            // citations are cleared as well. ViewState and generated images are left as they are.
            GeneratedText = string.Empty;
            UpdateGeneratedTextPreview();
            TextUserInput.Text = string.Empty;
            ClearSources();
        }

        /// <summary>
        /// Loads the editing context of the selected property and selects the matching view.
        /// </summary>
        public void LoadContext(string propertyName, Impression.Persistence.PersistedPropertiesCollection ppc, string childElementName, object control, string contentType)
        {

            // The graphic run is cancelled even when no storyboard is loaded and the method
            // returns early.
            CancelGraphicGeneration(showMessage: false);

            if (StateData.Storyboard == null)
                return;

            AiOperationHub.Instance.CancelLane("content:text");
            AiOperationHub.Instance.CancelLane("content:graphic");
            AiOperationHub.Instance.CancelLane("content:audio");
            AiOperationHub.Instance.CancelLane("content:audio:tts");
            AiOperationHub.Instance.CancelLane("content:captions:audio");
            AiOperationHub.Instance.CancelLane("content:captions:video");

            // The remaining context is reset before the new control is classified, so no reference
            // to a previously selected control survives this call.
            ActivePPC = ppc;
            SelectedImage = null;
            GeneratedImages.Clear();
            _layoutControl = null;
            _canvasElementControl = control as ICanvasElement;
            ViewState = ViewStates.Unknown;
            _mediaSequencerControl = null;
            _remediationAndFeedbackPanel = null;
            _commonPropertiesPanel = control as CommonPropertiesPanel;
            _meta = string.Empty;
            _expectsHtml = false;
            UpdateGeneratedTextPreview();

            // The layout is re-read here, so a storyboard type that changed since construction is
            // picked up before the label and metadata lookups.
            var sbType = StateData.Storyboard.SBType;
            var common = ProjectProperties.Templates.GetPPC(sbType, new Impression.Persistence.PersistedPropertiesCollection("properties"));

            _layout = common.GetString("layout", string.Empty);

            _remediationAndFeedbackPanel = control as RemediationAndFeedbackPanel;
            var layoutControl = control as ILayoutControl;
            var mediaSequencerControl = control as IMediaSequencerControl;

            ActivePropertyName = propertyName;
            // Runs against the layout just read and returns null when the property has no caption
            // or label attribute.
            ActivePropertyLabel = GetLabelForPropertyName(propertyName, childElementName);
            UpdateGraphicFitOptionVisibility(control);

            if (!string.IsNullOrWhiteSpace(_layout))
            {

                try
                {

                    var document = new XmlDocument();
                    document.LoadXml(_layout);

                    XmlNode propertyNode;

                    if (!string.IsNullOrWhiteSpace(childElementName))
                        propertyNode = document.SelectSingleNode("//*[@propertyName='" + childElementName + "']")?.SelectSingleNode(".//*[@propertyName='" + propertyName + "']");
                    else
                        propertyNode = document.SelectSingleNode("//*[@propertyName='" + propertyName + "']");

                    if (propertyNode != null)
                    {

                        var metaNode = propertyNode.SelectSingleNode("meta");

                        if (metaNode != null)
                            _meta = metaNode.InnerXml.Trim();

                        // A present but empty richText attribute counts as true, as do "true",
                        // "yes" and "1" in any case.
                        _expectsHtml = IsTruthyOrPresent(propertyNode.Attributes["richText"]);
                        UpdateGeneratedTextPreview();

                    }

                }
                catch (Exception ex)
                {

                    Console.WriteLine($"[Meta read error: {ex.Message}]");

                }

            }

            // The branches are checked in order, and the first match wins. The common properties
            // panel replaces the label and metadata with fixed learner-direction text and always
            // uses plain-text output. The remediation panel uses contentType, sequencers and
            // canvas elements use their type, and other controls fall through to the layout-field
            // checks.
            if (_commonPropertiesPanel != null)
            {

                ActivePropertyLabel = "Student directions";
                _meta = "Write clear, concise learner-facing directions for this storyboard. Return plain text.";
                _expectsHtml = false;
                UpdateGeneratedTextPreview();
                ViewState = ViewStates.Text;

            }
            else if (_remediationAndFeedbackPanel != null)
            {

                // contentType must be non-null for the remediation panel. A value other than the
                // four listed leaves ViewState at Unknown.
                switch (contentType.ToLower())
                {

                    case "text":
                        ViewState = ViewStates.Text;
                        break;

                    case "graphic":
                        ViewState = ViewStates.Graphic;
                        break;

                    case "audio":
                        ViewState = ViewStates.Audio;
                        break;

                    case "video":
                        ViewState = ViewStates.Video;
                        break;

                }

            }
            else if (mediaSequencerControl != null)
            {

                if (mediaSequencerControl is AudioSequencer)
                    ViewState = ViewStates.Audio;
                else if (mediaSequencerControl is VideoSequencer)
                    ViewState = ViewStates.Video;

                // Stored so that SetCaptionsFile and SetAudioFile can push the updated asset back
                // into the sequencer.
                _mediaSequencerControl = mediaSequencerControl;

            }
            else if (_canvasElementControl is CanvasGraphic)
            {

                ViewState = ViewStates.Graphic;

            }
            else if (_canvasElementControl is CanvasText)
            {

                ViewState = ViewStates.Text;

            }
            else
            {

                // FilePicker is tested on the raw control before any layout-field type, so it
                // selects the graphic view even if it also implements ILayoutControl.
                if (control is FilePicker)
                    ViewState = ViewStates.Graphic;
                else if (layoutControl is Textfield || layoutControl is ScriptField)
                    ViewState = ViewStates.Text;
                else if (layoutControl is GraphicPicker)
                    ViewState = ViewStates.Graphic;
                else if (layoutControl is VideoPicker)
                    ViewState = ViewStates.Video;
                else if (layoutControl is AudioPicker)
                    ViewState = ViewStates.Audio;

                // _layoutControl is set only in this fallback branch, and it may be null.
                // Accepting and the file helpers refresh through it only for plain layout fields.
                _layoutControl = layoutControl;

            }

            // The graphic fields are reset for every view, so a non-graphic selection never keeps
            // an earlier image description or filename.
            GraphicDescription = string.Empty;
            ImageFilename = string.Empty;
            GraphicDescriptionInput.Text = string.Empty;
            GraphicExists = false;

            if (ViewState == ViewStates.Graphic)
            {

                // GetAsset is given an empty default, so description and filename fall back to
                // empty strings. GraphicExists requires a database, a configured media path, a
                // non-blank filename, an existing resolved folder and the file inside it.
                var asset = ppc.GetAsset(propertyName, new AssetData("", "", "", null));

                GraphicDescription = asset?.Description ?? string.Empty;
                ImageFilename = asset?.Filename ?? string.Empty;
                GraphicDescriptionInput.Text = GraphicDescription;

                var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

                if (StateData.Database != null && !string.IsNullOrWhiteSpace(mediaPath) && !string.IsNullOrWhiteSpace(ImageFilename))
                {

                    var resolvedPath = new Detokenizer(StateData.Database).DetokenizePath(mediaPath);

                    GraphicExists = Directory.Exists(resolvedPath) && File.Exists(Path.Combine(resolvedPath, ImageFilename));

                }

            }

        }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(String info)
        {

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));

        }

        /// <summary>
        /// Determines if an image has been generated and can be accepted for use.
        /// </summary>
        public bool CanAccept
        {

            // The text view accepts any non-blank text, including placeholder and error strings
            // such as "Loading..." or "Error: ...". The graphic view needs a selected image with
            // PNG bytes and a filename. Audio and video apply their results directly, so they
            // report false here.
            get
            {

                switch (_viewState)
                {

                    case ViewStates.Graphic:

                        return SelectedImage?.PngBytes?.Length > 0 && !string.IsNullOrWhiteSpace(ImageFilename);

                    case ViewStates.Text:

                        return !string.IsNullOrWhiteSpace(GeneratedText);

                    default:

                        return false;

                }

            }

        }

        /// <summary>
        /// True while a graphic run owns the cancellation source. It is notified when a run starts,
        /// when it is cancelled, and when the owning run finishes.
        /// </summary>
        public bool IsGraphicGenerating => _graphicGenerationCancellation != null;

        private void OnCancelGraphicClick(object sender, System.Windows.RoutedEventArgs e)
        {
            CancelGraphicGeneration(showMessage: true);
        }

        /// <summary>
        /// Clearing the field before cancelling means the old run's finally block no longer sees
        /// itself as owner and leaves the shared state alone. The hub lane is cancelled too. The
        /// source is not disposed here, because the run's own finally block disposes it. The
        /// message is shown only for a user cancel.
        /// </summary>
        private void CancelGraphicGeneration(bool showMessage)
        {
            var run = _graphicGenerationCancellation;
            if (run == null)
                return;

            _graphicGenerationCancellation = null;
            AiOperationHub.Instance.CancelLane("content:graphic");
            run.Cancel();
            NotifyPropertyChanged(nameof(IsGraphicGenerating));
            IsProcessing = false;

            if (showMessage)
            {
                ProcessingStatus = "Graphic generation canceled.";
                GraphicResultText.Text = "Graphic generation canceled. You can change the request and try again.";
            }
        }

        /// <summary>
        /// Wraps Task.WhenAll into a Task&lt;bool&gt; so that several tasks fit the generic
        /// AwaitGraphicOperationAsync. Awaiting it rethrows the first exception of any faulted
        /// task.
        /// </summary>
        private static async Task<bool> WaitForGraphicTasksAsync(params Task[] tasks)
        {
            await Task.WhenAll(tasks).ConfigureAwait(false);
            return true;
        }

        /// <summary>
        /// Races the task against an infinite delay tied to a linked token, so a cancel returns
        /// control at once without waiting for a slow service call. An abandoned task gets a
        /// continuation that reads its exception, so a later fault is observed. The token is
        /// checked again even when the task won, and the finally block cancels the delay so the
        /// delay task ends in either case.
        /// </summary>
        private static async Task<T> AwaitGraphicOperationAsync<T>(Task<T> task, System.Threading.CancellationToken token)
        {
            using (var waiting = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(token))
            {
                try
                {
                    var completed = await Task.WhenAny(task, Task.Delay(System.Threading.Timeout.Infinite, waiting.Token)).ConfigureAwait(false);
                    if (!ReferenceEquals(completed, task))
                    {
                        _ = task.ContinueWith(faulted => { _ = faulted.Exception; }, System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted);
                        token.ThrowIfCancellationRequested();
                    }

                    token.ThrowIfCancellationRequested();
                    return await task.ConfigureAwait(false);
                }
                finally
                {
                    waiting.Cancel();
                }
            }
        }

        /// <summary>
        /// Executes when the user clicks the Accept button to apply the generated content.
        /// </summary>
        private void OnAcceptClick(object sender, RoutedEventArgs e)
        {

            // All edits are blocked when the lesson cannot be edited.
            if (!StateData.CanEditLesson) 
                return;

            switch (_viewState)
            {

                case ViewStates.Text:

                    if (!string.IsNullOrWhiteSpace(_activePropertyName) && _activePPC != null)
                    {

                        // The old value is read before writing, so DataChanged can carry both
                        // values. The text is stored with the Raw encoding type.
                        var oldText = _activePPC.GetString(_activePropertyName, "");

                        _activePPC.SetString(_activePropertyName, GeneratedText, Impression.Persistence.EncodingTypes.Raw);

                        // Only the first non-null target is refreshed, checked in this order:
                        // common panel, remediation panel, canvas element, layout control.
                        if (_commonPropertiesPanel != null)
                        {

                            _commonPropertiesPanel.UpdateProperty(_activePropertyName);

                        }
                        else if (_remediationAndFeedbackPanel != null)
                        {

                            _remediationAndFeedbackPanel.UpdateProperty(_activePropertyName);

                        }
                        else if (_canvasElementControl != null)
                        {

                            _canvasElementControl.Refresh();

                        }
                        else if (_layoutControl != null)
                        {

                            _layoutControl.Data = _activePPC;
                            _layoutControl.UpdateView();

                        }

                        // The sender is the common panel when there is one and otherwise
                        // _layoutControl, which is null for canvas and remediation selections. The
                        // change type is StoryboardComponent for the common panel and Text
                        // otherwise.
                        DataChanged?.Invoke(_commonPropertiesPanel != null ? (object)_commonPropertiesPanel : _layoutControl, new DataChangedEventArgs(
                            _activePropertyName,
                            (GeneratedText).Clone(),
                            oldText,
                            _commonPropertiesPanel != null ? Impression.Components.DataChangeTypes.StoryboardComponent : Impression.Components.DataChangeTypes.Text));

                    }

                    break;

                // This repeats CanAccept's graphic condition and also requires an active
                // collection.
                case ViewStates.Graphic:

                    if (_selectedImage?.PngBytes?.Length > 0 && !string.IsNullOrWhiteSpace(_imageFilename) && _activePPC != null)
                    {

                        var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

                        var detokenizer = new Detokenizer(StateData.Database);

                        var resolvedPath = detokenizer.DetokenizePath(mediaPath);

                        if (!Directory.Exists(resolvedPath))
                        {

                            AiMessageBox.Show(this, "The resolved media path does not exist:\n" + resolvedPath + "\n\nPlease verify your MediaPath setting.", "Missing Media Path", MessageBoxButton.OK, MessageBoxImage.Warning);
                            return;

                        }

                        // The saved file always uses the filename's base name with .png, so
                        // "diagram.jpg" is written as "diagram.png" in the resolved media folder.
                        var baseName = Path.GetFileNameWithoutExtension(_imageFilename);

                        var filePath = Path.Combine(resolvedPath, $"{baseName}.png");

                        if (File.Exists(filePath))
                        {

                            var msg = "A file with this name already exists. Do you want to overwrite the existing graphic?";
                            var title = "Confirm Overwrite";
                            // A YesNo box returns only Yes or No here, so the file is overwritten
                            // unless the user chooses No.
                            var result = AiMessageBox.Show(this, msg, title, MessageBoxButton.YesNo, MessageBoxImage.Warning);

                            if (result == MessageBoxResult.No)
                                return;

                        }

                        // Edit permission is checked again after the confirmation dialog returns.
                        if (!StateData.CanEditLesson)
                            return;

                        try
                        {

                            // FileMode.Create truncates an existing file. FileShare.None makes the
                            // open fail with an IOException if another process holds the file, and
                            // that case is reported with the in-use message below.
                            using (var fs = new System.IO.FileStream(filePath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None))
                            {

                                var pngBytes = _selectedImage.PngBytes ?? Array.Empty<byte>();

                                fs.Write(pngBytes, 0, pngBytes.Length);

                            }

                            // oldAD is a clone taken before the change, to serve as the previous
                            // value. newAD starts as a further clone, so fields other than
                            // filename and description carry over unchanged.
                            var oldAD = (AssetData)_activePPC.GetAsset(_activePropertyName, new AssetData("", "", "", null)).Clone();

                            var newAD = (AssetData)(oldAD.Clone() ?? new AssetData("", "", "", null));

                            newAD.Filename = Path.GetFileName(filePath);
                            newAD.Description = _graphicDescription;

                            _activePPC.SetAsset(_activePropertyName, newAD);

                            if (_canvasElementControl != null)
                            {

                                _canvasElementControl.Refresh();

                            }
                            else if (_layoutControl != null)
                            {

                                _layoutControl.Data = _activePPC;
                                _layoutControl.UpdateView();

                            }

                            // The asset is stored with only the file name, not the folder, and the
                            // event is raised with _layoutControl as sender even when a canvas
                            // element was refreshed.
                            DataChanged?.Invoke(_layoutControl, new DataChangedEventArgs(
                                _activePropertyName,
                                (newAD).Clone(),
                                oldAD,
                                Impression.Components.DataChangeTypes.GraphicsFile));

                        }
                        catch (IOException ex)
                        {

                            AiMessageBox.Show(this, "Unable to save image file:\n" + filePath + "\n\nThe file may be in use by another application.\n\nDetails: " + ex.Message, "File Access Error", MessageBoxButton.OK, MessageBoxImage.Error);

                        }
                        catch (Exception ex)
                        {

                            AiMessageBox.Show(this, "An unexpected error occurred while saving the image:\n" + ex.Message, "Save Error", MessageBoxButton.OK, MessageBoxImage.Error);

                        }

                    }

                    break;

            }
        }


        /// <summary>
        /// Executes when the user clicks the "Generate" button to create a transcription.
        /// </summary>
        private async void OnGenerateAudioCaptions(object sender, RoutedEventArgs e)
        {

            // With no active property collection there is nothing to caption.
            if (_activePPC == null)
                return;

            // The empty default AssetData means ad is non-null. A blank filename returns without
            // any message.
            var ad = _activePPC.GetAsset(_activePropertyName, new AssetData("", "", "", null));

            if (string.IsNullOrWhiteSpace(ad.Filename))
                return;

            var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

            var detokenizer = new Detokenizer(StateData.Database);

            var resolvedPath = detokenizer.DetokenizePath(mediaPath);

            if (!Directory.Exists(resolvedPath))
            {

                AiMessageBox.Show(this, "The resolved media path does not exist:\n" + resolvedPath + "\n\nPlease verify your MediaPath setting.", "Missing Media Path", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;

            }

            // The asset stores a filename relative to the resolved media folder, so the full path
            // is that folder plus the name.
            var filePath = System.IO.Path.Combine(resolvedPath, ad.Filename);

            ProcessingStatus = "Generating captions. Please wait...";

            IsProcessing = true;

            await GenerateAudioProperty(filePath);

        }

        /// <summary>
        /// Executes when the user clicks the button to convert the entered text to speech.
        /// </summary>
        private async void OnConvertTextToSpeech(object sender, RoutedEventArgs e)
        {

            if (string.IsNullOrWhiteSpace(TextToSpeechInput.Text))
            {
                AiMessageBox.Show(this, "Please enter text to convert to speech.",
                                "Missing Input", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // The pattern match fails both when nothing is selected and when the selected item is
            // not a VoiceOption.
            if (!(voiceComboBox.SelectedItem is VoiceOption selectedOption))
            {
                
                AiMessageBox.Show(this, "Please select a voice before generating audio.",
                                "Missing Voice Selection",
                                MessageBoxButton.OK, MessageBoxImage.Warning);
                return;

            }

            var result = selectedOption.Voice;

            var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

            var detokenizer = new Detokenizer(StateData.Database);

            var resolvedPath = detokenizer.DetokenizePath(mediaPath);
            
            // The dialog opens in the resolved media folder and proposes an MP3 name stamped with
            // the local date and time.
            var dialog = new SaveFileDialog
            {
                Title = "Save Generated Audio",
                Filter = "MP3 Files (*.mp3)|*.mp3",
                InitialDirectory = resolvedPath,
                FileName = $"tts_{DateTime.Now:yyyyMMdd_HHmmss}.mp3"
            };

            if (dialog.ShowDialog() != true)
                return;

            try
            {

                ProcessingStatus = "Converting text to speech.  Please wait...";
                IsProcessing = true;

                // The returned stream is copied to the chosen file. The share flags let other
                // processes read the file while it is being written, and Flush(true) also flushes
                // the operating system buffers to disk.
                using (var audioStream = await _speechService.ConvertTextToSpeechAsync(TextToSpeechInput.Text, result, Token))
                using (var fs = new FileStream(dialog.FileName, FileMode.Create, FileAccess.Write, FileShare.Read | FileShare.Write | FileShare.Delete))
                {

                    audioStream.CopyTo(fs);
                    fs.Flush(true); // Flushes to disk
                }

                var fileName = System.IO.Path.GetFileName(dialog.FileName);
                // Only the bare file name is stored on the asset, so the field resolves to the
                // saved audio only when the user saved it in the media folder.
                SetAudioFile(fileName);

                IsProcessing = false;

                AiMessageBox.Show(this, "Audio generated successfully.",
                                "Success", MessageBoxButton.OK, MessageBoxImage.Information);

            }
            catch (Exception ex)
            {

                IsProcessing = false;

                AiMessageBox.Show(this,
                                "Failed to generate audio:\n" + ex.Message,
                                "Error", MessageBoxButton.OK, MessageBoxImage.Error);

            }

        }

        /// <summary>
        /// Unlike the audio caption handler, a blank filename here shows a message before
        /// returning.
        /// </summary>
        private async void OnGenerateVideoCaptions(object sender, RoutedEventArgs e)
        {

            if (_activePPC == null)
                return;

            var ad = _activePPC.GetAsset(_activePropertyName, new AssetData("", "", "", null));

            if (string.IsNullOrWhiteSpace(ad.Filename))
            {

                AiMessageBox.Show(this, "No video file in selected field.", "Empty Video Field", MessageBoxButton.OK, MessageBoxImage.Information);
                return;

            }

            var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

            var detokenizer = new Detokenizer(StateData.Database);

            var resolvedPath = detokenizer.DetokenizePath(mediaPath);

            if (!Directory.Exists(resolvedPath))
            {

                AiMessageBox.Show(this, "The resolved media path does not exist:\n" + resolvedPath + "\n\nPlease verify your MediaPath setting.", "Missing Media Path", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;

            }

            var filePath = System.IO.Path.Combine(resolvedPath, ad.Filename);

            ProcessingStatus = "Generating captions. Please wait...";

            IsProcessing = true;

            await GenerateCaptionsForVideo(filePath);

        }

        private async void OnGenerateTextContentClick(object sender, RoutedEventArgs e)
        {

            // The placeholder is set before validation. A blank subject therefore replaces it with
            // a prompt message, which CanAccept still treats as acceptable text.
            GeneratedText = "Loading...";
        
            ProcessingStatus = "Generating text. Please wait...";

            IsProcessing = true;

            try
            {

                var subject = TextUserInput.Text.Trim();
            
                if (string.IsNullOrWhiteSpace(subject))
                {
                    
                    GeneratedText = "Please enter a subject.";
                    return;

                }

                ProcessingStatus = "Generating text. Please wait...";

                IsProcessing = true;

                // GenerateStringProperty reports most failures through GeneratedText itself. This
                // catch covers anything thrown outside its inner try, and the finally block clears
                // IsProcessing on every path.
                await GenerateStringProperty(subject);

            }
            catch (Exception ex)
            {
            
                GeneratedText = $"Error: {ex.Message}";
            
            }
            finally
            {

                IsProcessing = false;

            }
        }

        /// <summary>
        /// Same flow as the text handler, but messages go to GraphicResultText instead of the
        /// accepted content, so they never make the graphic acceptable.
        /// </summary>
        private async void OnGenerateGraphicClick(object sender, RoutedEventArgs e)
        {
            
            GraphicResultText.Text = "Loading...";

            ProcessingStatus = "Generating graphic.  Please wait...";

            IsProcessing = true;

            try
            {

                var subject = GraphicDescriptionInput.Text.Trim();

                if (string.IsNullOrWhiteSpace(subject))
                {
                    
                    GraphicResultText.Text = "Please enter a graphic description.";
                    return;

                }

                ProcessingStatus = "Generating graphic.  Please wait...";
                IsProcessing = true;

                await GenerateGraphicProperty(subject);

            }
            catch (Exception ex)
            {

                GraphicResultText.Text = $"Error: {ex.Message}";
                
            }
            finally
            {
                
                IsProcessing = false;
            }
        }
        
        /// <summary>
        /// Reference report from the last text request. It feeds the sources details view and is
        /// cleared with the citations.
        /// </summary>
        private ReferenceUseReport _lastSources;
        
        private void OnSourcesDetailsClick(object sender, System.Windows.RoutedEventArgs e)
        {
            if (_lastSources != null) ReferenceSourcesView.Show(_lastSources, System.Windows.Window.GetWindow(this));
        }
        
        /// <summary>
        /// The link may still be null if this runs before its template element exists, hence the
        /// null check.
        /// </summary>
        private void ClearSources()
        {
            Citations.Clear();
            _lastSources = null;
            if (SourcesDetailsLink != null) SourcesDetailsLink.Visibility = System.Windows.Visibility.Collapsed;
        }


        /// <summary>
        /// Cancels every other lane, snapshots the context, and begins the text lane. Beginning
        /// this lane again supersedes an earlier text run. The prompt is assembled in this order,
        /// with each section appearing only when its source is present: field metadata, layout-tool
        /// instruction, storyboard XML, selected property XML, property name, current value. The
        /// user's subject and an output-format instruction, HTML fragment or raw text depending on
        /// _expectsHtml, come last.
        /// </summary>
        private async Task GenerateStringProperty(string subject)
        {

            CancelOtherContentLanes("content:text");
            var stamp = GetCurrentStamp("Text");
            using (var op = AiOperationHub.Instance.Begin("content:text", Token))
            {
                ProcessingStatus = "Generating text…";
                IsProcessing = true;
                ClearSources();

                var prompt = new StringBuilder();

                if (!string.IsNullOrWhiteSpace(_meta))
                {
                    prompt.AppendLine("<!-- Metadata -->");
                    prompt.AppendLine("This describes the intent or purpose of the content field.");
                    prompt.AppendLine("It may include formatting expectations or relationships with other fields.");
                    prompt.AppendLine("Use it to understand how the text will be used, but do not include any of this explanation in the output.");
                    prompt.AppendLine(_meta.Trim());
                    prompt.AppendLine();
                }

                if (!string.IsNullOrWhiteSpace(_layout))
                {
                    prompt.AppendLine("call `get_storyboard_layout_info()` and `get_common_layout_info()` to retrieve structure and metadata that defines the user input controls that creates the data.");
                    prompt.AppendLine("It should only be used to clarify the intent or context of the content field that is being created or modified.");
                    prompt.AppendLine("You may use it to understand groupings or relationships between fields.  Only c");
                    prompt.AppendLine("Do not include layout data in the output.");
                    prompt.AppendLine();
                }

                var storyboardXml = StateData.Storyboard?.ToXmlString(formatted: true) ?? "";

                if (!string.IsNullOrWhiteSpace(storyboardXml))
                {
                    prompt.AppendLine("<!-- Storyboard XML -->");
                    prompt.AppendLine("This XML defines the structure and timing of the interactive content elements in the lesson.");
                    prompt.AppendLine("It may help you infer how the field relates to other visible elements.");
                    prompt.AppendLine("Each <ce> or <ppc> element represents a field, such as text, numbers, boolean, graphics, or other media types.");
                    prompt.AppendLine("Fields may be grouped or sequenced using positions and durations, and some fields reveal or depend on others.");
                    prompt.AppendLine();
                    prompt.AppendLine("You may use this structure to understand how the current field fits into the surrounding context.");
                    prompt.AppendLine("You may use this structure to make sure other <ce> of the same type does not have the same content.");
                    prompt.AppendLine("For example, a \"reveal\" field might follow a clickable topic field. A subParagraph may be hidden until its parent is triggered.");
                    prompt.AppendLine();
                    prompt.AppendLine("Use the storyboard structure to understand how this element relates to others, such as those that reveal or precede, or references it.");
                    prompt.AppendLine("Do not include any of the storyboard XML in your response. Do not describe the structure itself—use it only to guide your understanding of relationships between fields.");
                    prompt.AppendLine(storyboardXml.Trim());
                    prompt.AppendLine();
                }

                if (_activePPC != null)
                {
                    prompt.AppendLine("<!-- Selected Property -->");
                    prompt.AppendLine("This is the full XML representation of the field currently being edited");
                    prompt.AppendLine("Use it to understand any additional structure, such as media, captions, alignment, or conditions.");
                    prompt.AppendLine("Do not include this XML in your response.");
                    prompt.AppendLine(_activePPC.ToXmlString(formatted: true)?.Trim());
                    prompt.AppendLine();
                }

                if (!string.IsNullOrWhiteSpace(_activePropertyName))
                {
                    prompt.AppendLine("<!-- Selected Property Name -->");
                    prompt.AppendLine("This is the name of the property currently being generated.");
                    prompt.AppendLine("Use this to identify the specific field that needs content.");
                    prompt.AppendLine(_activePropertyName.Trim());
                    prompt.AppendLine();
                }

                // The current value is included only when non-blank, so an empty field gets fresh
                // content rather than a revision request.
                if (_activePPC != null && !string.IsNullOrWhiteSpace(_activePropertyName))
                {
                    var currentValue = _activePPC.GetString(_activePropertyName, "");

                    if (!string.IsNullOrWhiteSpace(currentValue))
                    {
                        prompt.AppendLine("<!-- Selected Property Value -->");
                        prompt.AppendLine("This is the current value of the property being modified.");
                        prompt.AppendLine("Use it as reference when revising, improving, or replacing content.");
                        prompt.AppendLine("The response shouls always modify the existing content.");
                        prompt.AppendLine(currentValue);
                        prompt.AppendLine();
                    }
                }

                prompt.AppendLine("The user has requested content on the following subject:");
                prompt.AppendLine(subject);
                prompt.AppendLine();

                if (_expectsHtml)
                    prompt.AppendLine("Please write content appropriate for this field on the subject and only the subject. Use the layout and storyboard structure to guide the phrasing and level of detail. The selected field is a rich text field that stores HTML. Return only an HTML fragment suitable for the field value. Do not return a full HTML document, markdown, scripts, style blocks, or explanations.");
                else
                    prompt.AppendLine("Please write content appropriate for this field on the subject and only the subject. Use the layout and storyboard structure to guide the phrasing and level of detail. Return only raw text, without formatting, explanation, or markup. ");

                var userPrompt = prompt.ToString();

                // Code to call OpenAI API and populate GeneratedText

                try
                {
                    // The assistant is re-initialized before each request with the current HTML
                    // flag, so its setup follows the selected field.
                    await InitializeAssistantAsync();

                    // This is a lazy filter, evaluated when the service enumerates it, so it
                    // reflects IsSelected at that time.
                    var files = _referenceFiles.Where(f => f.IsSelected);

                    // The model is chosen in this order: the combo box item, then the first model
                    // in SessionModelList, then the session default, then a fixed literal.
                    var selectedModel = ModelSelector.SelectedItem as string;
                    if (string.IsNullOrWhiteSpace(selectedModel))
                        selectedModel = SessionModelList.Models.FirstOrDefault() ?? Session?.DefaultModelOrDeployment ?? "gpt-5";

                    var response = await _textAssistantService.SendMessageAndRunAsync(userPrompt, files, selectedModel, ReasoningLevel, op.Token);
                    // Results are dropped silently when the lane was superseded or the stamp no
                    // longer matches. Stamps are compared by their ToString text, so the
                    // comparison depends on every stamp field appearing in that text.
                    if (!op.IsCurrent() || stamp.ToString() != GetCurrentStamp("Text").ToString()) return;

                    _lastSources = _textAssistantService.LastReferences;
                    if (_lastSources != null)
                    {
                        // The subject is attached to the report so the details view can show what
                        // the sources answered.
                        _lastSources.Request = subject; // surface "what it was in response to" in the details view
                        Citations.Add(_lastSources.Summary);
                    }
                    if (SourcesDetailsLink != null)
                        SourcesDetailsLink.Visibility = _lastSources != null ? System.Windows.Visibility.Visible : System.Windows.Visibility.Collapsed;
                    // Citations has no setter notification of its own, so the property is raised
                    // explicitly after the list changes.
                    NotifyPropertyChanged(nameof(Citations));

                    if (string.IsNullOrWhiteSpace(response))
                    {

                        GeneratedText = "The AI did not return any content. Please try again or rephrase the subject.";
                        return;

                    }

                    GeneratedText = response;

                }
                catch (OperationCanceledException)
                {

                    // A newer request/context superseded this one.
                }
                catch (HttpRequestException httpEx)
                {

                    GeneratedText = "A network error occurred. Please check your internet connection:\n" + httpEx.Message;

                }
                catch (Exception ex)
                {

                    GeneratedText = "An unexpected error occurred:\n" + ex.Message;

                }
                finally
                {

                    IsProcessing = false;

                }
            }
        }

        /// <summary>
        /// Cancels any earlier graphic run, then creates a source linked to Token and stores it as
        /// the shared cancellation, so the cancel button reaches this run. The lane begins with
        /// that source's token, so a user cancel also cancels the operation. Every service await
        /// goes through AwaitGraphicOperationAsync so that a cancel returns at once.
        /// </summary>
        private async Task GenerateGraphicProperty(string subject)
        {
            CancelGraphicGeneration(showMessage: false);
            var run = _graphicGenerationCancellation = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(Token);
            NotifyPropertyChanged(nameof(IsGraphicGenerating));
            CancelOtherContentLanes("content:graphic");
            var stamp = GetCurrentStamp("Graphic");
            using (var op = AiOperationHub.Instance.Begin("content:graphic", run.Token))
            {
                ProcessingStatus = "Generating image(s)…";
                IsProcessing = true;
                System.Threading.CancellationTokenSource descriptionCancellation = null;

                try
                {
                    ClearSources();
                    SelectedImage = null;
                    GeneratedImages.Clear();

                    var imagingSubject = subject;
                    // A request that refers to the current storyboard is first rewritten by the
                    // resolver, and that rewritten text becomes the subject of the image prompt.
                    if (GraphicPromptResolverService.ReferencesCurrentStoryboard(subject))
                    {
                        imagingSubject = await AwaitGraphicOperationAsync(
                            _graphicPromptResolverService.ResolveAsync(subject, "gpt-5-mini", op.Token),
                            op.Token);
                    }

                    // Zero or negative counts become 1, so a run always requests at least one
                    // image.
                    var imageCount = _imageCount <= 0 ? 1 : _imageCount;

                    var promptBuilder = new StringBuilder();
                    promptBuilder.AppendLine("You are an AI image assistant for an educational authoring tool.");
                    promptBuilder.AppendLine("The user will describe a concept, and your job is to generate a useful instructional graphic based on that subject.");
                    promptBuilder.AppendLine("Make the image visually informative, clear, and contextually relevant.");
                    promptBuilder.AppendLine("DO NOT put text or labels in the image, unless specifically asked to do so in the prompt.");
                    promptBuilder.AppendLine("Do not return text. Only return the graphic itself.");
                    promptBuilder.AppendLine();
                    promptBuilder.AppendLine("This is the User's request:");
                    promptBuilder.AppendLine(imagingSubject);

                    var prompt = promptBuilder.ToString();

                    // The Selected* properties were filled by RestoreImageSettings, so .Value is
                    // available here.
                    var options = new ImageGenerationOptions
                    {
                        Quality = SelectedQuality.Value,
                        Size = SelectedImageSize.Value,
                        Style = SelectedStyle.Value
                    };

                    // A null default is passed, so asset can be null. The fit options are then
                    // created only when fitting is enabled and both media dimensions are positive,
                    // for example 640 by 480 with Contain mode.
                    var asset = _activePPC?.GetAsset(_activePropertyName, null);
                    GeneratedImageOutputOptions outputOptions = null;

                    if (FitGeneratedImageToAssetDimensions &&
                        asset?.MediaOptions != null &&
                        asset.MediaOptions.Width > 0 &&
                        asset.MediaOptions.Height > 0)
                    {
                        outputOptions = new GeneratedImageOutputOptions
                        {
                            FitMode = GeneratedImageFitMode.Contain,
                            TargetWidth = asset.MediaOptions.Width,
                            TargetHeight = asset.MediaOptions.Height
                        };
                    }

                    // The description is generated in parallel with the images under its own
                    // linked source, so the finally block can cancel it separately. The
                    // continuation reads any fault so that it is observed even if the awaits below
                    // are abandoned.
                    descriptionCancellation = System.Threading.CancellationTokenSource.CreateLinkedTokenSource(op.Token);
                    // The raw subject, not the resolved text, is described, and it also serves as
                    // the fallback description.
                    var descriptionTask = GenerateGraphicSubjectDescriptionAsync(subject, subject, descriptionCancellation.Token);
                    _ = descriptionTask.ContinueWith(faulted => { _ = faulted.Exception; }, System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted);

                    ProcessingStatus = "Checking the lesson's references…";
                    var grounding = await AwaitGraphicOperationAsync(
                        ImageReferenceGrounding.ForOpenLessonAsync(imagingSubject, op.Token),
                        op.Token);

                    ProcessingStatus = "Generating image(s)…";
                    // Grounding from the lesson's references is awaited first because the image
                    // call takes it as input.
                    var imageTask = ImageReferenceGrounding.GenerateAsync(_imageService, prompt, grounding, imageCount, options, null, outputOptions, op.Token);

                    // The description method turns non-cancellation errors into a fallback, so
                    // only cancellation or an image failure can surface from this wait.
                    await AwaitGraphicOperationAsync(WaitForGraphicTasksAsync(descriptionTask, imageTask), op.Token);
                    // Result does not block here, because the awaited WhenAll has already
                    // completed both tasks.
                    var images = imageTask.Result;
                    if (!op.IsCurrent() || stamp.ToString() != GetCurrentStamp("Graphic").ToString()) return;

                    // The description is assigned only after the stale check passed and before any
                    // empty-result check, so it updates even when no image came back.
                    GraphicDescription = descriptionTask.Result;

                    if (images == null || images.Count == 0)
                    {

                        GraphicResultText.Text = "No image was returned. Try rewording the description.";
                        return;

                    }
                    GraphicResultText.Text = grounding.Summary == null
                        ? string.Empty
                        : "From the lesson's references: " + grounding.Summary + ".";

                    foreach (var image in images)
                        GeneratedImages.Add(image);
                    
                    // A single image is selected automatically. With several, the user must pick
                    // one before Accept is enabled.
                    if (images.Count == 1)
                        SelectedImage = images[0];

                }
                catch (OperationCanceledException)
                {

                    // A newer request/context superseded this one.
                }
                catch (HttpRequestException httpEx)
                {

                    // Errors from a run that was superseded or cancelled are not shown, so they
                    // cannot overwrite a newer run's status text.
                    if (_graphicGenerationCancellation != run || !op.IsCurrent()) return;
                    GraphicResultText.Text = "A network error occurred. Please check your internet connection:\n" + httpEx.Message;

                }
                catch (Exception ex)
                {
                    if (_graphicGenerationCancellation != run || !op.IsCurrent()) return;
                    GraphicResultText.Text = "An unexpected error occurred:\n" + ex.Message;

                }
                finally
                {
                    // Only the active graphic run owns the shared generation controls;
                    // an older superseded request must not reset a newer one.
                    descriptionCancellation?.Cancel();
                    descriptionCancellation?.Dispose();
                    // Only the owning run clears the shared source and IsProcessing. The source is
                    // disposed in every case, even after CancelGraphicGeneration has set the field
                    // to null.
                    if (_graphicGenerationCancellation == run)
                    {
                        _graphicGenerationCancellation = null;
                        NotifyPropertyChanged(nameof(IsGraphicGenerating));
                        IsProcessing = false;
                    }
                    run.Dispose();
                }
            }
        }

        /// <summary>
        /// Asks the chat service for a 3-to-8-word topic phrase describing the image request.
        /// Cancellation is rethrown so the graphic run can stop. Any other failure returns the
        /// trimmed fallback, or "Instructional graphic" when that is blank.
        /// </summary>
        private async Task<string> GenerateGraphicSubjectDescriptionAsync(string subjectRequest, string fallback, System.Threading.CancellationToken token)
        {
            try
            {
                const string instructions =
                    "Identify the instructional subject depicted by this image request. " +
                    "Return only a short noun phrase of 3 to 8 words. Describe the topic, not the image. " +
                    "Ignore resolution, dimensions, orientation, medium, style, composition, positions, lighting, colors, labels, and arrangement. " +
                    "Do not use a colon, sentence, heading, or explanation. " +
                    "Example: 'High-res landscape vector showing fog, pressure systems, and wind' becomes 'Atmospheric weather conditions'. " +
                        "Example: 'Arrange six instruments in a 3x2 grid' becomes 'Common weather instruments'.\n\n" +
                    "User's subject request:\n";

                var response = await _chatService.GenerateTextAsync(instructions + subjectRequest, "gpt-5-mini", token);
                return LimitGraphicSubjectDescription(response, fallback);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch
            {
                return LimitGraphicSubjectDescription(fallback, "Instructional graphic");
            }
        }

        /// <summary>
        /// Normalizes a model reply into a short label. For example, "\"Subject: Cloud formation
        /// types\nMore text\"" loses its outer quotes, keeps its first line, drops the "Subject:"
        /// prefix and returns "Cloud formation types". Text after the first remaining colon is
        /// kept, so "Topic: Fog" becomes "Fog". The result is capped at 10 words and then at 100
        /// characters. A blank result becomes "Instructional graphic".
        /// </summary>
        private static string LimitGraphicSubjectDescription(string value, string fallback)
        {
            var description = string.IsNullOrWhiteSpace(value) ? fallback : value;
            description = (description ?? "Instructional graphic").Trim().Trim('"', '\'', '`');

            // Keep only the first line, then cap the description's word count and length.
            var lineEnd = description.IndexOfAny(new[] { '\r', '\n' });
            if (lineEnd >= 0)
                description = description.Substring(0, lineEnd).Trim();

            if (description.StartsWith("SUBJECT:", StringComparison.OrdinalIgnoreCase))
                description = description.Substring(8).Trim();

            var markerIndex = description.IndexOf(':');
            if (markerIndex >= 0)
                description = description.Substring(markerIndex + 1).Trim();

            // A null separator splits on whitespace. The words are rejoined with single spaces
            // only when there are more than 10, so shorter replies keep their original spacing.
            string[] words = description.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            if (words.Length > 10)
                description = string.Join(" ", words, 0, 10);

            if (description.Length > 100)
            {
                description = description.Substring(0, 100).TrimEnd();
            }

            return string.IsNullOrWhiteSpace(description) ? "Instructional graphic" : description;
        }

        /// <summary>
        /// Extracts the video's audio with ffmpeg, transcribes it to WebVTT, and writes the result
        /// next to the media as the video's base name with .vtt. For example, "intro.mp4" produces
        /// "intro.vtt", and an existing file of that name is overwritten. The stale check runs
        /// before writing and again before updating the asset; if only the second one fails, the
        /// file stays on disk but the asset is not changed.
        /// </summary>
        private async Task GenerateCaptionsForVideo(string videoFilePath)
        {

            CancelOtherContentLanes("content:captions:video");
            var stamp = GetCurrentStamp("VideoCaptions");
            using (var op = AiOperationHub.Instance.Begin("content:captions:video", Token))
            {
                ProcessingStatus = "Generating captions…";
                IsProcessing = true;

                try
                {

                    ClearSources();

                    if (string.IsNullOrWhiteSpace(videoFilePath) || !System.IO.File.Exists(videoFilePath))
                    {

                        AiMessageBox.Show(this, "Please provide a valid video file.", "Missing File", MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;

                    }

                    // The extracted audio is held in memory and passed under a fixed file name.
                    // Both streams are disposed when the block ends, including on early returns.
                    using (var audioStream = await ExtractAudioToStreamAsync(videoFilePath, cancellationToken: op.Token))
                    using (var vttStream = await _transcriptionService.TranscribeToVttStreamAsync(audioStream, "transcription.mp3", op.Token))
                    {

                        if (vttStream == null)
                        {

                            AiMessageBox.Show(this, "No VTT stream was returned.", "Empty Stream", MessageBoxButton.OK, MessageBoxImage.Information);
                            return;

                        }

                        if (!op.IsCurrent() || stamp.ToString() != GetCurrentStamp("VideoCaptions").ToString()) return;

                        var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

                        var detokenizer = new Detokenizer(StateData.Database);

                        var resolvedPath = detokenizer.DetokenizePath(mediaPath);

                        if (!Directory.Exists(resolvedPath))
                        {

                            AiMessageBox.Show(this, $"The media path does not exist:\n{resolvedPath}", "Media Path Error", MessageBoxButton.OK, MessageBoxImage.None);
                            return;

                        }

                        var baseName = System.IO.Path.GetFileNameWithoutExtension(videoFilePath);
                        var vttFilename = baseName + ".vtt";
                        var targetPath = System.IO.Path.Combine(resolvedPath, vttFilename);

                        using (var fileStream = new FileStream(targetPath, FileMode.Create, FileAccess.Write))
                        {

                            // The 81920-byte buffer matches the Stream.CopyTo default, and the
                            // lane token can stop the copy.
                            await vttStream.CopyToAsync(fileStream, 81920, op.Token);

                        }

                        if (!op.IsCurrent() || stamp.ToString() != GetCurrentStamp("VideoCaptions").ToString()) return;

                        SetCaptionsFile(vttFilename);

                        AiMessageBox.Show(this, "The .vtt file has been created.", "Captions File Success", MessageBoxButton.OK, MessageBoxImage.Information);

                    }

                }
                catch (OperationCanceledException)
                {

                    // A newer request/context superseded this one.
                }
                catch (HttpRequestException httpEx)
                {

                    AiMessageBox.Show(this, $"A network error occurred:\n{httpEx.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                }
                catch (Exception ex)
                {

                    AiMessageBox.Show(this, $"An unexpected error occurred:\n{ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                }
                finally
                {

                    IsProcessing = false;

                }
            }
        }


        /// <summary>
        /// Follows the same steps as video captions, but opens the audio file directly and passes
        /// its full path as the transcription file name. The .vtt is named after the audio's base
        /// name in the media folder.
        /// </summary>
        private async Task GenerateAudioProperty(string audioFilePath)
        {

            CancelOtherContentLanes("content:captions:audio");
            var stamp = GetCurrentStamp("AudioCaptions");
            using (var op = AiOperationHub.Instance.Begin("content:captions:audio", Token))
            {
                ProcessingStatus = "Transcribing audio…";
                IsProcessing = true;

                try
                {

                    ClearSources();

                    if (string.IsNullOrWhiteSpace(audioFilePath) || !System.IO.File.Exists(audioFilePath))
                    {

                        AiMessageBox.Show(this, "Please provide a valid audio file.", "Missing File", MessageBoxButton.OK, MessageBoxImage.Warning);
                        return;

                    }

                    using (var audioInput = System.IO.File.OpenRead(audioFilePath))
                    using (var vttStream = await _transcriptionService.TranscribeToVttStreamAsync(audioInput, audioFilePath, op.Token))
                    {

                        if (vttStream == null)
                        {

                            AiMessageBox.Show(this, "No VTT stream was returned.", "Empty Stream", MessageBoxButton.OK, MessageBoxImage.Information);
                            return;

                        }

                        // If the context changed while transcription ran, the method returns
                        // before resolving the media path, so nothing is written.
                        if (!op.IsCurrent() || stamp.ToString() != GetCurrentStamp("AudioCaptions").ToString()) return;

                        var mediaPath = ProjectProperties.Media.GetString("MediaPath", string.Empty);

                        var detokenizer = new Detokenizer(StateData.Database);

                        var resolvedPath = detokenizer.DetokenizePath(mediaPath);

                        if (!Directory.Exists(resolvedPath))
                        {

                            AiMessageBox.Show(this, $"The media path does not exist:\n{resolvedPath}", "Media Path Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                            return;

                        }

                        var baseName = System.IO.Path.GetFileNameWithoutExtension(audioFilePath);
                        var vttFilename = baseName + ".vtt";
                        var targetPath = System.IO.Path.Combine(resolvedPath, vttFilename);

                        using (var fileStream = new FileStream(targetPath, FileMode.Create, FileAccess.Write))
                        {

                            await vttStream.CopyToAsync(fileStream, 81920, op.Token);

                        }

                        if (!op.IsCurrent() || stamp.ToString() != GetCurrentStamp("AudioCaptions").ToString()) return;

                        SetCaptionsFile(vttFilename);

                        AiMessageBox.Show(this, "The .vtt file has been created.", "Captions File Success", MessageBoxButton.OK, MessageBoxImage.Information);

                    }

                }
                catch (OperationCanceledException)
                {

                    // A newer request/context superseded this one.
                }
                catch (HttpRequestException httpEx)
                {

                    AiMessageBox.Show(this, $"A network error occurred:\n{httpEx.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                }
                catch (Exception ex)
                {

                    AiMessageBox.Show(this, $"An unexpected error occurred:\n{ex.Message}", "Error", MessageBoxButton.OK, MessageBoxImage.Error);

                }
                finally
                {

                    IsProcessing = false;

                }
            }
        }

        /// <summary>
        /// Cancels the in-flight work of every content lane except the given one.
        /// Starting generation within the same lane supersedes the prior run.
        /// </summary>
        private void CancelOtherContentLanes(string except)
        {

            // A new graphic run cancels its own predecessor through CancelGraphicGeneration, so
            // that method is called here only when another lane is starting.
            if (except != "content:graphic")
                CancelGraphicGeneration(showMessage: false);

            // "content:audio" is not in this list, so only ClearContext and LoadContext cancel
            // that lane. Names are compared case-insensitively.
            string[] lanes = { "content:text", "content:graphic", "content:audio:tts", "content:captions:audio", "content:captions:video" };
            for (int i = 0; i < lanes.Length; i++)
            {
                if (!string.Equals(lanes[i], except, System.StringComparison.OrdinalIgnoreCase))
                    AiOperationHub.Instance.CancelLane(lanes[i]);
            }

        }

        /// <summary>
        /// Walks up the visual and logical tree from this control to the hosting SmartContentAssistant.
        /// </summary>
        private SmartContentAssistant FindHostAssistant()
        {
            // The visual parent is tried first and the logical parent is used when there is none.
            // The result is null when the control is not hosted inside a SmartContentAssistant.
            DependencyObject current = this;
            while (current != null)
            {
                if (current is SmartContentAssistant sca)
                    return sca;
                current = VisualTreeHelper.GetParent(current) ?? LogicalTreeHelper.GetParent(current);
            }
            return null;
        }

        /// <summary>
        /// Snapshots the current editing target/tab/property so an in-flight request can detect that
        /// the context has since changed (storyboard, tab, or property) and drop its results instead
        /// of writing them to the wrong place.
        /// </summary>
        private ContextStamp GetCurrentStamp(string viewName) =>
            new ContextStamp(StateData.Storyboard?.SBID, FindHostAssistant()?.SelectedTab?.Name, ActivePPC, _activePropertyName, viewName ?? ViewState.ToString());

        /// <summary>
        /// Retrieves the label for a specific property name from the common and storyboard layout XML.
        /// This label is typically used as a UI caption for the selected element.
        /// </summary>
        /// <param name="propertyName">The propertyName to look for.</param>
        /// <param name="childElementName">The optional child element name used to locate the property.</param>
        /// <returns>The label string if found; otherwise, <c>null</c>.</returns>
        private string GetLabelForPropertyName(string propertyName, string childElementName)
        {
            // Without storyboard layout XML, no label is looked up, even if the common layout has
            // one.
            if (string.IsNullOrWhiteSpace(_layout))
                return null;

            try
            {
                var document = new XmlDocument();
                document.LoadXml(_layout);

                var commonLayoutXml = ProjectProperties.SbGeneral.GetString("CommonLayout", "");
                XmlDocument commonDocument = null;

                if (!string.IsNullOrWhiteSpace(commonLayoutXml))
                {
                    commonDocument = new XmlDocument();
                    commonDocument.LoadXml(commonLayoutXml);
                }

                // Combine the common and the storyboard specific layout so the property can be found in either.
                var combined = new XmlDocument();
                // Builds a <Layouts> document holding the common layout under <Common> and the
                // storyboard layout under <Specific>, so both can be searched together. Because
                // Common comes first, a document-wide search finds a common definition before a
                // specific one with the same name.
                var root = combined.CreateElement("Layouts");
                combined.AppendChild(root);

                if (commonDocument?.DocumentElement != null)
                {
                    var commonElement = combined.CreateElement("Common");
                    commonElement.AppendChild(combined.ImportNode(commonDocument.DocumentElement, true));
                    root.AppendChild(commonElement);
                }

                if (document.DocumentElement != null)
                {
                    var specificElement = combined.CreateElement("Specific");
                    specificElement.AppendChild(combined.ImportNode(document.DocumentElement, true));
                    root.AppendChild(specificElement);
                }

                XmlNode searchRoot = root;

                // If childElementName is set, search within the sequencer item with that propertyName first.
                if (!string.IsNullOrWhiteSpace(childElementName))
                {
                    // Any of the four sequencer item kinds matches. When none carries the child
                    // name, the search falls back to the whole combined document.
                    var sequencerXPath = "//*[local-name()='SequencerItem' or local-name()='AudioSequencerItem' or local-name()='VideoSequencerItem' or local-name()='TimeSequencerItem'][@propertyName=\"" + childElementName + "\"]";
                    searchRoot = combined.SelectSingleNode(sequencerXPath) ?? root;
                }

                var propertyXPath = ".//*[@propertyName=\"" + propertyName + "\"]";

                // Within the chosen root the first descendant match wins. If the sequencer item
                // has no such property, the whole combined document is searched.
                var propertyNode = searchRoot.SelectSingleNode(propertyXPath)
                    ?? combined.SelectSingleNode("//*[@propertyName=\"" + propertyName + "\"]");

                if (propertyNode != null)
                {

                    // caption takes priority over label. Whitespace and trailing colons are
                    // removed, so " Title: " becomes "Title".
                    var captionAttribute = propertyNode.Attributes["caption"] ?? propertyNode.Attributes["label"];
                    
                    if (captionAttribute != null)
                        return captionAttribute.Value.Trim().TrimEnd(':');

                }
            }
            catch (Exception ex)
            {

                // Malformed layout XML is logged to the console, and the method returns null like
                // an unmatched property.
                Console.WriteLine($"[GetLabelForPropertyName error: {ex.Message}]");

            }

            return null;

        }

        /// <summary>
        /// Initializes image options and restores previous settings.
        /// </summary>
        private void InitializeImageOptions()
        {
            // Create lists of enum options
            ImageSizeOptions = new List<EnumOption<GeneratedImageSize>>
            {
                new EnumOption<GeneratedImageSize> { Label = "Square (1024×1024)", Value = GeneratedImageSize.W1024xH1024 },
                new EnumOption<GeneratedImageSize> { Label = "Landscape (1792×1024)", Value = GeneratedImageSize.W1792xH1024 },
                new EnumOption<GeneratedImageSize> { Label = "Portrait (1024×1792)", Value = GeneratedImageSize.W1024xH1792 }
            };

            // The first entry of each list is the default used when no saved setting matches.
            ImageQualityOptions = new List<EnumOption<GeneratedImageQuality>>
            {
                new EnumOption<GeneratedImageQuality> { Label = "Standard (faster)", Value = GeneratedImageQuality.Standard },
                new EnumOption<GeneratedImageQuality> { Label = "High (slower)", Value = GeneratedImageQuality.High }
            };

            ImageStyleOptions = new List<EnumOption<GeneratedImageStyle>>
            {
                new EnumOption<GeneratedImageStyle> { Label = "Vivid (colorful and expressive)", Value = GeneratedImageStyle.Vivid },
                new EnumOption<GeneratedImageStyle> { Label = "Natural (more photorealistic)", Value = GeneratedImageStyle.Natural }
            };

            // Restore previous settings or set defaults
            RestoreImageSettings();

        }

        private async Task InitializeAssistantAsync()
        {

            // _expectsHtml is passed so the assistant's setup follows the selected field's output
            // format.
            await _textAssistantService.InitializeTextAssistantAsync(_expectsHtml);

        }

        /// <summary>
        /// Returns true when the attribute exists and is empty or holds a true value.
        /// </summary>
        private static bool IsTruthyOrPresent(XmlAttribute attribute)
        {

            // Examples: richText="" gives true, "Yes" gives true, "1" gives true, "false" gives
            // false, and a missing attribute gives false.
            if (attribute == null)
                return false;

            var value = attribute.Value;

            if (string.IsNullOrWhiteSpace(value))
                return true;

            return value.Equals("true", StringComparison.OrdinalIgnoreCase)
                || value.Equals("yes", StringComparison.OrdinalIgnoreCase)
                || value.Equals("1", StringComparison.OrdinalIgnoreCase);

        }

        /// <summary>
        /// Restores the image option settings from saved values or applies defaults.
        /// </summary>
        private void RestoreImageSettings()
        {
            var savedStyle = Properties.Settings.Default.OpenAI_ImageStyle;
            var savedQuality = Properties.Settings.Default.OpenAI_ImageQuality;
            var savedSize = Properties.Settings.Default.OpenAI_ImageSize;

            // A saved value matches an option when it equals the option's Label text, ignoring
            // case; otherwise the first option is used. Each assignment goes through the setter,
            // which writes the setting back and saves it.
            SelectedStyle = ImageStyleOptions.FirstOrDefault(o => o.Label.ToString()
                .Equals(savedStyle, StringComparison.OrdinalIgnoreCase)) ?? ImageStyleOptions[0];

            SelectedQuality = ImageQualityOptions.FirstOrDefault(o => o.Label.ToString()
                .Equals(savedQuality, StringComparison.OrdinalIgnoreCase)) ?? ImageQualityOptions[0];

            SelectedImageSize = ImageSizeOptions.FirstOrDefault(o => o.Label.ToString()
                .Equals(savedSize, StringComparison.OrdinalIgnoreCase)) ?? ImageSizeOptions[0];

        }

        /// <summary>
        /// Extracts the audio track of a video into a memory stream using ffmpeg.
        /// </summary>
        private async Task<Stream> ExtractAudioToStreamAsync(string inputVideoPath, int timeoutMilliseconds = 30000, CancellationToken cancellationToken = default)
        {
            // ffmpeg is expected in Resources\Tools\ffmpeg under the application folder.
            var ffmpegPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources", "Tools", "ffmpeg", "ffmpeg.exe");
            // -vn drops the video stream. The audio is converted to 16-bit little-endian PCM at
            // 16000 Hz, mono, and written as WAV to standard output.
            var arguments = $"-i \"{inputVideoPath}\" -vn -acodec pcm_s16le -ar 16000 -ac 1 -f wav pipe:1";

            var tcs = new TaskCompletionSource<bool>();
            var outputStream = new MemoryStream();

            var process = new Process
            {
                StartInfo = new ProcessStartInfo
                {
                    FileName = ffmpegPath,
                    Arguments = arguments,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    UseShellExecute = false,
                    CreateNoWindow = true
                },
                EnableRaisingEvents = true
            };

            // Process exit completes the wait. With EnableRaisingEvents set, this handler runs
            // once the process ends.
            process.Exited += (sender, args) =>
            {
                tcs.TrySetResult(true);
                process.Dispose();
            };

            // The timeout defaults to 30 seconds. Zero or negative values disable it, leaving only
            // the caller's token.
            var cts = new CancellationTokenSource();
            // Only apply the timeout when a positive value is given.
            if (timeoutMilliseconds > 0)
                cts.CancelAfter(timeoutMilliseconds);

            // When either the caller's token or the timeout fires, ffmpeg is killed if still
            // running and the wait is cancelled. The await below then throws an
            // OperationCanceledException, which the caption method handles in its cancellation
            // branch.
            CancellationTokenSource.CreateLinkedTokenSource(cancellationToken, cts.Token).Token.Register(() =>
            {
                try
                {
                    if (!process.HasExited)
                        process.Kill();
                }
                catch { }
                tcs.TrySetCanceled();
                process.Dispose();
            });

            process.Start();
            // Standard error is read asynchronously with no handler attached. Draining it keeps
            // ffmpeg from blocking when its error output fills the pipe.
            process.BeginErrorReadLine();

            // Standard output is copied into memory on a worker thread while the process runs, so
            // the whole extracted WAV ends up in outputStream.
            var copyTask = Task.Run(async () =>
            {
                using (var stdout = process.StandardOutput.BaseStream)
                {
                    await stdout.CopyToAsync(outputStream, 81920, cancellationToken);
                }
            }, cancellationToken);

            await tcs.Task;
            await copyTask;

            // The stream is rewound after writing so the transcription service reads from the
            // start.
            outputStream.Position = 0;
            return outputStream;
        }

        /// <summary>
        /// Sets the caption file on the active asset. oldAD is a clone taken first so the change
        /// event can carry the previous value. An existing asset keeps its other fields, and a
        /// missing one is created with only the caption set. Sequencers and layout fields are
        /// refreshed and notified; for any other control the asset is updated but nothing is
        /// refreshed and no event is raised.
        /// </summary>
        private void SetCaptionsFile(string vttFileName)
        {

            if (!StateData.CanEditLesson) return;
            if (_activePPC == null || string.IsNullOrWhiteSpace(_activePropertyName) || string.IsNullOrWhiteSpace(vttFileName))
                return;

            var oldAD = (AssetData)_activePPC.GetAsset(_activePropertyName, new AssetData("", "", "", null)).Clone();
            var currentAD = _activePPC.GetAsset(_activePropertyName, null);

            if (currentAD != null)
            {
                // This assumes an existing asset has non-null MediaOptions.
                currentAD.MediaOptions.CaptionsFile = vttFileName;
                _activePPC.SetAsset(_activePropertyName, currentAD);
            }
            else
            {
                currentAD = new AssetData("", "", "", null)
                {
                    MediaOptions = { CaptionsFile = vttFileName }
                };

                _activePPC.SetAsset(_activePropertyName, currentAD);
            }

            if (_mediaSequencerControl != null)
            {

                if (_mediaSequencerControl is AudioSequencer audioSeq)
                {

                    audioSeq.UpdateSource(currentAD);
                    // Sequencer changes are reported with the fixed key "AudioFile" rather than
                    // the property name, and with this control as sender.
                    DataChanged?.Invoke(this, new DataChangedEventArgs(
                        "AudioFile",
                        (currentAD).Clone(),
                        oldAD,
                        Impression.Components.DataChangeTypes.AudioFile));

                }
                else if (_mediaSequencerControl is VideoSequencer videoSeq)
                {
                    
                    videoSeq.UpdateSource(currentAD);
                    DataChanged?.Invoke(this, new DataChangedEventArgs(
                        "VideoFile",
                        (currentAD).Clone(),
                        oldAD,
                        Impression.Components.DataChangeTypes.AudioFile));

                }

            }
            else if (_layoutControl != null)
            {
                _layoutControl.Data = _activePPC;
                _layoutControl.UpdateView();

                DataChanged?.Invoke(_layoutControl, new DataChangedEventArgs(
                    _activePropertyName,
                    (currentAD).Clone(),
                    oldAD,
                    Impression.Components.DataChangeTypes.CaptionsFile));

            }


        }

        /// <summary>
        /// Points the active asset at a new audio file name, creating the asset if it is missing.
        /// The remediation panel takes priority over sequencers and layout fields for refresh and
        /// notification. Only an audio sequencer is updated; a video sequencer gets neither a
        /// refresh nor an event.
        /// </summary>
        private void SetAudioFile(string audioFileName)
        {
            
            if (!StateData.CanEditLesson)
                return;

            if (_activePPC == null || string.IsNullOrWhiteSpace(_activePropertyName) || string.IsNullOrWhiteSpace(audioFileName))
                return;

            var oldAD = (AssetData)_activePPC.GetAsset(_activePropertyName, new AssetData("", "", "", null)).Clone();
            var currentAD = _activePPC.GetAsset(_activePropertyName, null);

            if (currentAD != null)
            {
                currentAD.Filename = audioFileName;
                _activePPC.SetAsset(_activePropertyName, currentAD);
            }
            else
            {
                // A new asset gets the audio name as its filename and empty strings for its other
                // text fields.
                currentAD = new AssetData(audioFileName, "", "", null);
                
                _activePPC.SetAsset(_activePropertyName, currentAD);

            }

            if (_remediationAndFeedbackPanel != null)
            {


                _remediationAndFeedbackPanel.UpdateProperty(_activePropertyName);
                // The remediation panel is both refreshed and used as sender, with the
                // StoryboardFile change type.
                DataChanged?.Invoke(_remediationAndFeedbackPanel, new DataChangedEventArgs(
                    _activePropertyName,
                    (currentAD).Clone(),
                    oldAD,
                    Impression.Components.DataChangeTypes.StoryboardFile));

            }
            else if (_mediaSequencerControl != null)
            {

                if (_mediaSequencerControl is AudioSequencer audioSeq)
                {

                    audioSeq.UpdateSource(currentAD);
                    DataChanged?.Invoke(this, new DataChangedEventArgs(
                        "AudioFile",
                        (currentAD).Clone(),
                        oldAD,
                        Impression.Components.DataChangeTypes.AudioFile));

                }

            }
            else if (_layoutControl != null)
            {

                // The layout control receives the whole collection before UpdateView, so the field
                // redraws from the new asset.
                _layoutControl.Data = _activePPC;
                _layoutControl.UpdateView();

                DataChanged?.Invoke(_layoutControl, new DataChangedEventArgs(
                    _activePropertyName,
                    (currentAD).Clone(),
                    oldAD,
                    Impression.Components.DataChangeTypes.GraphicsFile));

            }

        }

    }

}
