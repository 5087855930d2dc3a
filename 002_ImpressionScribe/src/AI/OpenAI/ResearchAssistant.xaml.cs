/*
 * Provides a WPF chat panel that sends the user's questions, with the chosen reference files, to a
 * research service built from the bound AI session, and shows replies, sources and glossary drafts
 * as stacked rows. Setting Session builds a fresh ResearchResponsesService and raises ClientReady;
 * InitializeAsssistantAsync then runs that service's own setup once, and the research button sends
 * the text either as a normal request or, when it starts with /glossary, to glossary drafting.
 * Both paths share the busy indicator, the reference file list and one cancellation token, and
 * append to ChatPanel. The static QuickAttachments helper checks picked files by type and size and
 * turns selected ones into Responses content parts: images, whole PDFs, or inline text, including
 * text read from .docx packages.
 */
using OpenAI;
using OpenAI.Responses;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Xml.Linq;
using WpfBrushes = System.Windows.Media.Brushes;

namespace ImpressionScribe.AI.OpenAI
{
    public partial class ResearchAssistant : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Replaced whenever Session changes and set to null when Session is cleared; every request
        /// and initialisation goes through this instance.
        /// </summary>
        private ResearchResponsesService _researchAssistantService;
        /// <summary>
        /// Only InitializeAsssistantAsync sets this to true, and only after the service's
        /// InitializeAsync succeeds; SetSession clears it for each new non-null session.
        /// </summary>
        public bool IsInititialized { get; private set; }



        private bool _hasConversation;

        /// <summary>
        /// True once the conversation has any messages.
        /// </summary>
        public bool HasConversation
        {
            get => _hasConversation;
            private set
            {
                // Returning early on an unchanged value keeps bindings from being notified when
                // nothing changed, since AddChatMessage and AddSourcesRow set this on every row
                // they add.
                if (_hasConversation == value) return;
                _hasConversation = value;
                OnPropertyChanged(nameof(HasConversation));
                // IsChatEmpty has no field of its own and is computed from the same flag, so its
                // change has to be raised here too or bindings to it would not update.
                OnPropertyChanged(nameof(IsChatEmpty));
            }
        }

        /// <summary>
        /// Starts true, because no rows exist yet, and becomes false with the first message or
        /// sources row; nothing in this class sets it back.
        /// </summary>
        public bool IsChatEmpty => !_hasConversation;

        // Shared, frozen brush for user message bubbles.
        private static readonly Brush UserBubbleBrush = CreateFrozenBrush(234, 241, 243);

        /// <summary>
        /// Freezing makes the brush read-only, so the one static instance can be shared by every
        /// user bubble and used from any thread.
        /// </summary>
        private static Brush CreateFrozenBrush(byte r, byte g, byte b)
        {
            var brush = new SolidColorBrush(System.Windows.Media.Color.FromRgb(r, g, b));
            brush.Freeze();
            return brush;
        }



        /// <summary>
        /// Changing the value calls OnSessionChanged, which rebuilds the service; the default is
        /// null, so there is no service until a session is assigned.
        /// </summary>
        public static readonly DependencyProperty SessionProperty =
            DependencyProperty.Register(
                nameof(Session),
                typeof(IAiSession),
                typeof(ResearchAssistant),
                new FrameworkPropertyMetadata(null, OnSessionChanged)); // Triggered when set

        /// <summary>
        /// Raised after every Session change, including a change to null, and only if SetSession
        /// did not throw; subscribers can use it to call InitializeAsssistantAsync on the new
        /// service.
        /// </summary>
        public event EventHandler ClientReady;

        /// <summary>
        /// Passed unchanged to both the research and glossary requests; it defaults to Medium until
        /// a caller sets it.
        /// </summary>
        public ResponseReasoningEffortLevel ReasoningLevel { get; set; } = ResponseReasoningEffortLevel.Medium;

        public IAiSession Session
        {
            get => (IAiSession)GetValue(SessionProperty);
            set => SetValue(SessionProperty, value);
        }

        private static void OnSessionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var klu = d as ResearchAssistant;
            // The service is rebuilt first so that ClientReady handlers already see the new
            // service.
            klu.SetSession();
            klu.ClientReady?.Invoke(klu, EventArgs.Empty);
        }

        private void SetSession()
        {
            // Handle null
            try
            {
                // A null session leaves no service, so InitializeAsssistantAsync throws and
                // GenerateGlossaryAsync shows an error until a session is assigned again.
                if (Session == null)
                {
                    _researchAssistantService = null;
                    return;
                }
                // A new service is built for each session change; any initialisation state in the
                // old one is discarded, and IsInititialized is reset so
                // InitializeAsssistantAsync initialises the new service.
                IsInititialized = false;
                _researchAssistantService = new ResearchResponsesService(Session, null);
            }
            catch (ArgumentException ex)
            {
                // Argument errors from the service constructor are wrapped, with the original kept
                // as inner exception, so callers setting Session see one clear message.
                throw new ArgumentException("Invalid AI session provided. Please ensure the session is properly initialized.", ex);
            }
            catch (Exception ex)
            {
                // Any other failure is wrapped as InvalidOperationException with the original as
                // inner exception.
                throw new InvalidOperationException("Failed to initialize Research Assistant Service. See inner exception for details.", ex);
            }
        }
        /// <summary>
        /// Starts as an empty list so requests made before ReferenceFiles is set send no
        /// references; the property's own default is null.
        /// </summary>
        private List<UploadedAssistantFile> _referenceFiles = new List<UploadedAssistantFile>();

        public List<UploadedAssistantFile> ReferenceFiles 
        {
            get => (List<UploadedAssistantFile>)GetValue(ReferenceFilesProperty);
            set => SetValue(ReferenceFilesProperty, value); 
        }

        public static readonly DependencyProperty ReferenceFilesProperty =
            DependencyProperty.Register(
                nameof(ReferenceFiles),
                typeof(List<UploadedAssistantFile>),
                typeof(ResearchAssistant),
                new FrameworkPropertyMetadata(null, OnReferenceFilesChanged)); // Triggered when set

        private static void OnReferenceFilesChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var klu = d as ResearchAssistant;
            klu.SetReferenceFiles();
        }

        private void SetReferenceFiles()
        {
            // The field holds the same list object as the property, so items added to or removed
            // from that list later are seen by the next request without another property change.
            _referenceFiles = ReferenceFiles;
        }




        /// <summary>
        /// Passed to every service call made here; CancellationToken.None means those calls cannot
        /// be cancelled until a caller sets Token.
        /// </summary>
        CancellationToken _token = CancellationToken.None;
        public CancellationToken Token { get => _token ; set {  _token = value; } }


        #region constructor
        public ResearchAssistant()
        {
            InitializeComponent();
            // Binding to the control itself lets its own XAML bind directly to properties such as
            // IsChatEmpty and HasConversation.
            DataContext = this;

        }
        #endregion



        #region INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Property updated event when the value of the published property is updated
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        #endregion


        /// <summary>
        /// Must run after Session is set, because it needs the service that SetSession builds;
        /// calling it again once it has succeeded does nothing.
        /// </summary>
        public async Task InitializeAsssistantAsync()
        {
            // Cheap guard — nothing to do until the service exists.
            if (_researchAssistantService is null)
                throw new InvalidOperationException("Service not available.");
            try
            {
                // Already set up.
                if (IsInititialized)
                    return;

                // Open the busy indicator before awaiting the remote call so
                // the user gets visual feedback.
                _busyIndicator.BusyContent = "Initializing Research Assistant.  One moment please...";
                // The busy indicator is shown before the await so it stays visible while the
                // remote setup runs.
                _busyIndicator.IsBusy = true;



                // Only the service's own asynchronous initialisation.
                await _researchAssistantService.InitializeAsync(_token);
                                
                // Mark initialised BEFORE clearing the busy indicator so the
                // caller never observes a flipped flag without the UI state.
                IsInititialized = true;
                _busyIndicator.IsBusy = false;
                
            }
            catch (System.Exception ex)
            {
                _busyIndicator.IsBusy = false;
                // The failure is rethrown as a plain Exception that carries only the original
                // message, after the busy indicator has been cleared.
                throw new Exception(ex.Message);
            }

            return;

            
        }
        

        /// <summary>
        /// Handles the research button: a /glossary command goes to glossary drafting, blank input
        /// is ignored, and anything else is sent as a research question with the current reference
        /// files.
        /// </summary>
        private async void OnDoResearchClick(object sender, RoutedEventArgs e)
        {
            if (IsGlossaryCommand(UserInput.Text))
            {
                // Substring(9) drops the nine characters of "/glossary"; for "/glossary cell
                // biology" the instructions become "cell biology", and a bare "/glossary" gives an
                // empty string.
                await GenerateGlossaryAsync(UserInput.Text.Trim().Substring(9).Trim());
                return;
            }
            if (string.IsNullOrWhiteSpace(UserInput.Text))
                return;

            try
            {
                // The question is shown before the request starts, so it stays in the transcript
                // even when the request then fails.
                AddChatMessage(UserInput.Text, true);

                _busyIndicator.BusyContent = "Researching.  One moment please...";
                _busyIndicator.IsBusy = true;

                // The model is picked in this order: the selector's current item, the first model
                // in SessionModelList.Models, the session's default model or deployment, and last
                // the literal name.
                var model = ModelSelector.SelectedItem as string;
                if (string.IsNullOrWhiteSpace(model))
                    model = SessionModelList.Models.FirstOrDefault() ?? Session?.DefaultModelOrDeployment ?? "gpt-5";

                var response = await _researchAssistantService.SendMessageAndRunAsync(UserInput.Text, _referenceFiles, model,  ReasoningLevel, _token);
                if (string.IsNullOrWhiteSpace(response))
                { 
                    AddChatMessage("No response received from the assistant.", false);
                    _busyIndicator.IsBusy = false; 
                    return;
                }


                // Check if the response indicates that the info couldn't be found
                if (response.Trim().Trim('`') == "CAN_NOT_FIND")
                    AddChatMessage("The assistant could not find relevant information in the provided reference material.", false);
                else
                    AddChatMessage(response, false);


                // The references reported for the latest request are shown under the reply;
                // AddSourcesRow adds nothing when the service reports none.
                AddSourcesRow(_researchAssistantService.LastReferences);

            }
                      
            catch (ValidationException ex)
            {
                // Validation problems get their own dialog title; every other exception is shown
                // with the generic error prefix.
                AiMessageBox.Show(this, ex.Message, "Validation Failed", MessageBoxButton.OK, MessageBoxImage.None);
                return;
            }
            catch (Exception ex)
            {
                AiMessageBox.Show(this, "An unexpected error occurred: " + ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.None);
                return;
            }
            finally 
            { 
                // Runs on success, failure and the empty-reply return alike, so the typed question
                // is always cleared and the busy indicator always closed.
                UserInput.Text = string.Empty; 
                _busyIndicator.IsBusy = false; 
            }
        }

        /// <summary>
        /// Accepts "/glossary" alone or followed by whitespace, ignoring case and surrounding
        /// spaces: "/Glossary terms" is a command, while "/glossaryterms" is not, because its tenth
        /// character is not whitespace.
        /// </summary>
        public static bool IsGlossaryCommand(string text)
        {
            var value = (text ?? string.Empty).Trim();
            return value.Equals("/glossary", StringComparison.OrdinalIgnoreCase) ||
                   (value.StartsWith("/glossary", StringComparison.OrdinalIgnoreCase) && value.Length > 9 && char.IsWhiteSpace(value[9]));
        }

        private async Task GenerateGlossaryAsync(string instructions)
        {
            // A request already running keeps the indicator busy, so a second glossary request is
            // dropped instead of overlapping it.
            if (_busyIndicator.IsBusy) return;
            try
            {
                if (_researchAssistantService is null) throw new InvalidOperationException("Connect the Smart Content Assistant to an AI provider first.");
                _busyIndicator.BusyContent = "Drafting glossary from selected sources. No files will be changed...";
                _busyIndicator.IsBusy = true;
                var model = ModelSelector.SelectedItem as string;
                if (string.IsNullOrWhiteSpace(model))
                    model = SessionModelList.Models.FirstOrDefault() ?? Session?.DefaultModelOrDeployment;
                // The draft returned offers Count and ToJson; the JSON string is what the review
                // and copy links use.
                var draft = await _researchAssistantService.GenerateGlossaryAsync(instructions, _referenceFiles, model, ReasoningLevel, _token);
                // The command is echoed only after the draft arrives, so a failed or cancelled
                // request leaves no user message in the transcript.
                AddChatMessage("/glossary" + (string.IsNullOrWhiteSpace(instructions) ? "" : " " + instructions), true);
                if (draft.Count == 0)
                {
                    AddChatMessage("No supported glossary terms were found. Try another topic, a different reference excerpt, or an attachment containing definitions.", false);
                }
                else
                {
                    AddChatMessage($"Draft glossary: {draft.Count} terms. Review the definitions and aliases against the sources before saving. This is a focused draft; it may not include every term in the documents or images. No file has been changed.", false);
                    // The actions row carries the draft as JSON so it can be reviewed in the
                    // Glossary Manager or copied without another request.
                    AddGlossaryDraftActions(draft.ToJson());
                }
                AddSourcesRow(_researchAssistantService.LastReferences);
                // Input is cleared only after success; on cancellation or error the typed command
                // stays so it can be sent again.
                UserInput.Text = string.Empty;
            }
            catch (OperationCanceledException)
            {
                // Cancellation through Token is reported in the chat rather than in a dialog.
                AddChatMessage("Glossary generation cancelled. No file was changed.", false);
            }
            catch (Exception ex)
            {
                AiMessageBox.Show(this, ex.Message, "Unable to generate glossary", MessageBoxButton.OK, MessageBoxImage.None);
            }
            finally { _busyIndicator.IsBusy = false; }
        }

        private void AddGlossaryDraftActions(string json)
        {
            // The left margin indents the links under the assistant message they belong to.
            var row = new TextBlock { Margin = new Thickness(20, 4, 0, 12), TextWrapping = TextWrapping.Wrap };
            var open = new Hyperlink(new Run("Review in Glossary Manager...")) { Style = TryFindResource("TextLinkStyle") as Style };
            // Both handlers capture the same JSON string, so the links keep working on this draft
            // even after later requests produce new ones.
            open.Click += (s, e) =>
            {
                try
                {
                    // The manager opens as a modal dialog owned by the window hosting this
                    // control, and is given the draft before it is shown.
                    var window = new ImpressionScribe.Dialogs.GlossaryManager { Owner = Window.GetWindow(this) };
                    window.LoadDraftJson(json);
                    window.ShowDialog();
                }
                catch (Exception ex) { AiMessageBox.Show(this, ex.Message, "Unable to open glossary draft", MessageBoxButton.OK, MessageBoxImage.None); }
            };
            var copy = new Hyperlink(new Run("Copy JSON")) { Style = TryFindResource("TextLinkStyle") as Style };
            copy.Click += (s, e) =>
            {
                // Clipboard calls can throw, for example when another process holds the clipboard,
                // so the error is shown instead of ending the click handler.
                try { Clipboard.SetText(json); }
                catch (Exception ex) { AiMessageBox.Show(this, ex.Message, "Unable to copy glossary", MessageBoxButton.OK, MessageBoxImage.None); }
            };
            row.Inlines.Add(open);
            // The run of spaces only separates the two links on the same line.
            row.Inlines.Add(new Run("    "));
            row.Inlines.Add(copy);
            ChatPanel.Children.Add(row);
            ChatScrollViewer.ScrollToEnd();
        }


        // Super simple chat transcript panel helper
        // A single conversation bubble for a chat message.
        private void AddChatMessage(string message, bool isUserMessage)
        {
            var rowGrid = new Grid
            {
                HorizontalAlignment = HorizontalAlignment.Stretch
            };
            rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = GridLength.Auto });
            rowGrid.ColumnDefinitions.Add(new ColumnDefinition { Width = new GridLength(1, GridUnitType.Star) });

            var icon = new Image
            {
                Width = 16,
                Height = 16,
                Stretch = System.Windows.Media.Stretch.Uniform,
                Margin = new Thickness(0, 1, 10, 0),
                VerticalAlignment = VerticalAlignment.Top,
                Source = new BitmapImage(new Uri(isUserMessage ? "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_user.png"
                                                               : "pack://application:,,,/ImpressionScribe;component/AI/OpenAI/Images/icon_bot.png", UriKind.Absolute))
            };
            Grid.SetColumn(icon, 0);

            // Shared AI markdown viewer so assistant paragraphs, lists and
            // tables render with correct spacing. The bubble background
            // already supplies the light colour for user messages.
            var messageViewer = MarkdownFlow.CreateViewer(message ?? string.Empty, !isUserMessage);
            Grid.SetColumn(messageViewer, 1);

            rowGrid.Children.Add(icon);
            rowGrid.Children.Add(messageViewer);

            ChatPanel.Children.Add(new Border
            {
                Child = rowGrid,
                Padding = new Thickness(10, 8, 10, 8),
                Margin = new Thickness(0, 3, 0, 3),
                CornerRadius = new CornerRadius(8),
                // Only user bubbles use an actual fill; assistant messages stay transparent.
                Background = isUserMessage ? UserBubbleBrush : WpfBrushes.Transparent
            });
            // Any message, user or assistant, marks the chat as having a conversation, which also
            // clears IsChatEmpty.
            HasConversation = true;
            // Scrolling after each addition keeps the newest row in view.
            ChatScrollViewer.ScrollToEnd();
        }


        // Adds the sources row (footnote count + where each source was found)
        // below the latest assistant message.
        private void AddSourcesRow(ReferenceUseReport report)
        {
            // A null report means the request returned no reference use, so no row is added.
            if (report is null) return;
            // ReferenceSourcesView builds the row content; this method only places it in the
            // transcript and updates the conversation state.
            ChatPanel.Children.Add(ReferenceSourcesView.CreateChatRow(report));
            HasConversation = true;
            ChatScrollViewer.ScrollToEnd();
        }


   


    }

    // lightweight storage for uploaded file metadata
    public sealed class UploadedAssistantFile
    {
        /// <summary>
        /// Files made by QuickAttachments.Create get an id of "quick:" followed by a 32-digit hex
        /// GUID.
        /// </summary>
        public string Id { get; set; }
        public string FileName { get; set; }
        /// <summary>
        /// Only selected files pass the Pictures and Documents filters, so clearing this leaves a
        /// file out of requests without removing it.
        /// </summary>
        public bool IsSelected { get; set; }
        /// <summary>
        /// Decides whether a file is sent as an image part or as a document part.
        /// </summary>
        public bool IsImage { get; set; }
        /// <summary>
        /// Create sets this for images and PDFs only; text and Word files keep null.
        /// </summary>
        public string MimeType { get; set; }
        /// <summary>
        /// Files are read again from this path at send time, so a file deleted after attaching is
        /// dropped by the filters.
        /// </summary>
        public string LocalPath { get; set; }
    }

    /// <summary>
    /// Quick Attachments: files the user wants taken into account for a request right now
    /// (a marked-up picture, reviewer comments), without adding them to the References library.
    /// Pictures and PDFs are sent whole with the request; text and Word (.docx) files become inline
    /// text. They are sent with every request, so they are capped at <see cref="MaxPdfPages"/> PDF
    /// pages or <see cref="MaxTextCharacters"/> characters; long documents belong in References.
    /// </summary>
    public static class QuickAttachments
    {
        /// <summary>
        /// The longest PDF accepted, in pages.
        /// </summary>
        public const int MaxPdfPages = 30;

        /// <summary>
        /// A typed attachment that is not a PDF is read as text, and is still sent whole with
        /// every request, so even a few hundred thousand characters would slow and cost every turn
        /// of a conversation.
        /// </summary>
        public const int MaxTextCharacters = 100000;

        /// <summary>Caps the size of a PDF, including one whose pages could not be counted.</summary>
        private const long MaxPdfBytes = 20L * 1024 * 1024;

        /// <summary>
        /// Extensions are compared after lowercasing, so ".PNG" matches ".png".
        /// </summary>
        private static readonly string[] ImageExtensions = { ".png", ".jpg", ".jpeg", ".gif", ".bmp", ".webp" };
        private static readonly string[] TextExtensions = { ".txt", ".md", ".markdown", ".json" };

        public static bool IsImageFile(string path) =>
            ImageExtensions.Contains((Path.GetExtension(path) ?? string.Empty).ToLowerInvariant());

        /// <summary>Describes a file the user picked. Throws when it can not be attached.</summary>
        public static UploadedAssistantFile Create(string path)
        {
            // Vets a picked file: images are accepted by extension, PDFs are read and checked
            // against the page and byte caps, and text or Word files are read in full to check
            // their length; other types throw.
            if (!File.Exists(path)) throw new InvalidOperationException("The file was not found.");
            var extension = (Path.GetExtension(path) ?? string.Empty).ToLowerInvariant();
            var item = new UploadedAssistantFile
            {
                Id = "quick:" + Guid.NewGuid().ToString("N"),
                FileName = Path.GetFileName(path),
                IsSelected = true,
                LocalPath = path
            };
            if (ImageExtensions.Contains(extension))
            {
                item.IsImage = true;
                item.MimeType = ImageMimeType(extension);
            }
            else if (extension == ".pdf")
            {
                var bytes = File.ReadAllBytes(path);
                var pages = CountPdfPages(bytes);
                // Either cap rejects a PDF: a 40-page file fails on pages, and a 25 MB file whose
                // pages counted as zero fails on bytes.
                if (pages > MaxPdfPages || bytes.Length > MaxPdfBytes)
                    throw new InvalidOperationException(TooLong(pages > 0 ? pages + " pages" : "too large"));
                item.MimeType = "application/pdf";
            }
            else if (extension == ".docx" || TextExtensions.Contains(extension))
            {
                // The text is read only to measure it; DocumentParts reads the file again each
                // time it is sent.
                var text = ReadText(path);
                if (text.Length > MaxTextCharacters)
                    throw new InvalidOperationException(TooLong("about " + text.Length / 3000 + " pages"));
            }
            else
                throw new InvalidOperationException("Quick Attachments take pictures, PDF, Word (.docx), text, Markdown and JSON files.");
            return item;
        }

        private static string TooLong(string size)
        {
            // The message always quotes the PDF page cap, even when a text file's length caused
            // the rejection.
            return "This file is long (" + size + "). Quick Attachments are sent whole with every request, so they are meant for short files such as reviewer comments (up to " +
                   MaxPdfPages + " pages). Add long documents to References instead; the assistants search them there.";
        }

        /// <summary>
        /// Keeps entries that are non-null, selected, marked as images and whose LocalPath still
        /// exists; a null sequence gives an empty list.
        /// </summary>
        public static List<UploadedAssistantFile> Pictures(IEnumerable<UploadedAssistantFile> files) =>
            (files ?? Enumerable.Empty<UploadedAssistantFile>()).Where(f => f is not null && f.IsSelected && f.IsImage &&
                !string.IsNullOrWhiteSpace(f.LocalPath) && File.Exists(f.LocalPath)).ToList();

        /// <summary>
        /// The same filter as Pictures, except that it keeps files not marked as images.
        /// </summary>
        public static List<UploadedAssistantFile> Documents(IEnumerable<UploadedAssistantFile> files) =>
            (files ?? Enumerable.Empty<UploadedAssistantFile>()).Where(f => f is not null && f.IsSelected && !f.IsImage &&
                !string.IsNullOrWhiteSpace(f.LocalPath) && File.Exists(f.LocalPath)).ToList();

        /// <summary>A line telling the assistant what the attached items are.</summary>
        public static string Note(IEnumerable<UploadedAssistantFile> files)
        {
            // Both filters run again here, so only files that would actually be sent are named.
            var pictures = Pictures(files); var documents = Documents(files);
            if (pictures.Count + documents.Count == 0) return string.Empty;
            // Pictures come first, then documents, each name in double quotes, giving e.g.
            // "a.png", "notes.docx".
            var names = string.Join(", ", pictures.Concat(documents).Select(f => "\"" + f.FileName + "\""));
            return "The author attached " + names + " to this request (Quick Attachments). Take them into account " +
                   "as the author's direction for this work, for example a marked-up picture showing what to focus on " +
                   "or reviewer comments to address.";
        }

        /// <summary>
        /// PDFs are sent whole as file parts, introduced by a text part naming the file; other
        /// documents are sent as their text inline. Unreadable files are left out rather than
        /// failing the request.
        /// </summary>
        public static List<ResponseContentPart> DocumentParts(IEnumerable<UploadedAssistantFile> files)
        {
            // Built per request from the files' current contents; parts come in the order
            // Documents returns the files.
            var parts = new List<ResponseContentPart>();
            foreach (var file in Documents(files))
            {
                try
                {
                    if (string.Equals(Path.GetExtension(file.LocalPath), ".pdf", StringComparison.OrdinalIgnoreCase))
                    {
                        var bytes = File.ReadAllBytes(file.LocalPath);
                        // A PDF gives two parts, a text part naming it and then the file part, so
                        // the model can link the content to its file name.
                        parts.Add(ResponseContentPart.CreateInputTextPart(
                            "Attached by the author: \"" + file.FileName + "\" (PDF, next)."));
                        parts.Add(ResponseContentPart.CreateInputFilePart(BinaryData.FromBytes(bytes), "application/pdf", file.FileName));
                    }
                    else
                    {
                        // Other documents become one text part with start and end marker lines
                        // around the file's text.
                        parts.Add(ResponseContentPart.CreateInputTextPart(
                            "Attached by the author: \"" + file.FileName + "\"" + Environment.NewLine +
                            "--- start of " + file.FileName + " ---" + Environment.NewLine + ReadText(file.LocalPath) + Environment.NewLine +
                            "--- end of " + file.FileName + " ---"));
                    }
                }
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is InvalidOperationException)
                {
                    Trace.TraceWarning("[Quick Attachments] " + file.FileName + " left out: " + ex.Message);
                }
            }
            return parts;
        }

        public static List<ResponseContentPart> PictureParts(IEnumerable<UploadedAssistantFile> files)
        {
            var parts = new List<ResponseContentPart>();
            foreach (var file in Pictures(files))
            {
                try
                {
                    // MimeType comes from Create; when it is blank the type is worked out again
                    // from the file extension.
                    string mime = string.IsNullOrWhiteSpace(file.MimeType) ? ImageMimeType(Path.GetExtension(file.LocalPath)) : file.MimeType;
                    // Pictures are sent as image bytes at the high detail level.
                    parts.Add(ResponseContentPart.CreateInputImagePart(BinaryData.FromBytes(File.ReadAllBytes(file.LocalPath), mime), ResponseImageDetailLevel.High));
                }
                catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException)
                {
                    Trace.TraceWarning("[Quick Attachments] " + file.FileName + " left out: " + ex.Message);
                }
            }
            return parts;
        }

        /// <summary>
        /// Word files go through ReadDocx; all other files are read as UTF-8 text, with a byte
        /// order mark, if present, choosing the encoding instead.
        /// </summary>
        public static string ReadText(string path)
        {
            if ((Path.GetExtension(path) ?? string.Empty).ToLowerInvariant() == ".docx") return ReadDocx(path);
            // FileShare.ReadWrite allows reading a file that another program still has open for
            // writing.
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var reader = new StreamReader(stream, Encoding.UTF8, true))
                return reader.ReadToEnd();
        }

        // A .docx is a package of XML. Reading it through System.IO.Packaging needs no Word
        // installation, and the file is opened read-only and shared, so it may stay open in Word.
        // Comments are listed after the document text.
        #region Word reading
        internal static string ReadDocx(string path)
        {
            // Writes each body paragraph on its own line, then, if the package has a comments
            // part, a heading followed by one "- author: text" line per comment.
            using (var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            using (var package = System.IO.Packaging.Package.Open(stream, FileMode.Open, FileAccess.Read))
            {
                var builder = new StringBuilder();
                var document = LoadPart(package, "/word/document.xml")
                    ?? throw new InvalidOperationException("This Word file has no document text.");
                foreach (var paragraph in document.Descendants(W + "p"))
                    builder.AppendLine(ParagraphText(paragraph));
                // The comments part is optional; when it is missing the list is empty and no
                // comment heading is written.
                var comments = (LoadPart(package, "/word/comments.xml")?.Descendants(W + "comment") ?? Enumerable.Empty<XElement>()).ToList();
                if (comments.Count > 0)
                {
                    builder.AppendLine();
                    builder.AppendLine("Comments in the document:");
                    foreach (var comment in comments)
                    {
                        string author = (string)comment.Attribute(W + "author");
                        // Empty paragraphs in a comment are skipped and the rest are joined with
                        // single spaces.
                        string text = string.Join(" ", comment.Descendants(W + "p").Select(ParagraphText).Where(s => s.Length > 0));
                        builder.AppendLine("- " + (string.IsNullOrWhiteSpace(author) ? string.Empty : author + ": ") + text);
                    }
                }
                // TrimEnd removes the line break left after the last paragraph or comment.
                return builder.ToString().TrimEnd();
            }
        }

        private static XDocument LoadPart(System.IO.Packaging.Package package, string partPath)
        {
            var uri = new Uri(partPath, UriKind.Relative);
            // Returns null instead of throwing when the part is missing, so callers decide whether
            // that is an error.
            if (!package.PartExists(uri)) return null;
            using (var stream = package.GetPart(uri).GetStream(FileMode.Open, FileAccess.Read))
                return XDocument.Load(stream);
        }

        private static string ParagraphText(XElement paragraph)
        {
            var builder = new StringBuilder();
            // Descendants walks the paragraph in document order, so text, tabs and breaks come out
            // in reading order across nested runs.
            foreach (var node in paragraph.Descendants())
            {
                if (node.Name == W + "t") builder.Append(node.Value);
                else if (node.Name == W + "tab") builder.Append('\t');
                else if (node.Name == W + "br" || node.Name == W + "cr") builder.Append('\n');
            }
            // Trim removes leading and trailing whitespace, tabs and breaks included, so an empty
            // paragraph gives an empty string.
            return builder.ToString().Trim();
        }

        /// <summary>
        /// Every WordprocessingML element and attribute used above is looked up in this namespace.
        /// </summary>
        private static readonly XNamespace W = "http://schemas.openxmlformats.org/wordprocessingml/2006/main";
        #endregion

        /// <summary>
        /// The number of PDF pages, counted without a PDF library by matching "/Type /Page"
        /// entries; the (?![A-Za-z]) keeps "/Type /Pages" (the page tree) from matching. Pages
        /// inside compressed object streams are not found, so a count of zero means
        /// "could not count": the byte cap still applies then.
        /// </summary>
        public static int CountPdfPages(byte[] bytes) =>
            System.Text.RegularExpressions.Regex.Matches(Encoding.GetEncoding(28591).GetString(bytes),
                @"/Type\s*/Page(?![A-Za-z])").Count;

        private static string ImageMimeType(string ext)
        {
            // A null extension is treated as empty and falls to the default case.
            switch ((ext ?? string.Empty).ToLowerInvariant())
            {
                case ".png": return "image/png";
                case ".jpg":
                case ".jpeg": return "image/jpeg";
                case ".gif": return "image/gif";
                case ".bmp": return "image/bmp";
                case ".webp": return "image/webp";
                // Any other extension gets the generic binary type.
                default: return "application/octet-stream";
            }
        }
    }
}
