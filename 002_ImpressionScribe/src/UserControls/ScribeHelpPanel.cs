/*
 * Implements a two-mode assistant panel, built entirely in code, that takes a typed question and
 * shows answers, suggested actions and sources in a scrolling transcript. Ask snapshots the open
 * project, gets a model session from AskScribeConfiguration, and then runs one of two paths: a
 * general chat that carries recent history, or a Scribe action attempt that falls back to a help
 * answer which reads project data through the UI Dispatcher. The _request field serves as the
 * single busy flag: while it is set, Ask, Clear, mode switching and help-link navigation either
 * return early or are disabled, and each path's finally block resets it. Project and lesson change
 * events are handled only between Loaded and Unloaded, where they refresh the context label and
 * the cached storyboard knowledge.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Threading;
using ImpressionScribe.AI.Help;
using ImpressionScribe.AI.OpenAI;
using Newtonsoft.Json.Linq;
namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Sealed user control; the whole visual tree is created in the constructor rather than in
    /// XAML.
    /// </summary>
    public sealed class ScribeHelpPanel : UserControl
    {
        #region Conversational surface
        // One panel instance remembers a draft and transcript for each mode.
        int _activeMode;
        readonly ScrollViewer _scroll;
        /// <summary>
        /// Non-null while an Ask or a help-link navigation is running. Stop, Clear, Ask and the
        /// progress callback all check it, and each finally block sets it back to null before
        /// disposing the source.
        /// </summary>
        CancellationTokenSource _request;
        bool IsGeneral { get { return _activeMode == 1; } }
        /// <summary>
        /// AddText and AddAnswer append through this property, so their output lands in the
        /// transcript of whichever mode is current.
        /// </summary>
        StackPanel ActiveConversation { get { return IsGeneral ? _generalConversation : _conversation; } }
        /// <summary>
        /// Blank text and the exact text "Ready" both hide the status line, which makes "Ready" the
        /// idle state; any other message is shown.
        /// </summary>
        string Status { set { _status.Text = value; _status.Visibility = string.IsNullOrWhiteSpace(value) || value == "Ready" ? Visibility.Collapsed : Visibility.Visible; } }
        /// <summary>
        /// The hint appears only when the current mode's transcript has no children; it is
        /// re-evaluated after adds, clears and mode switches.
        /// </summary>
        void UpdateEmptyState()
        {
            _emptyHint.Visibility = ActiveConversation.Children.Count == 0
                ? Visibility.Visible : Visibility.Collapsed;
        }

        /// <summary>
        /// Set by the host. It receives the request, a database and a lesson, plus a token. When it
        /// is null, Ask passes no navigator to the action service, AddNavigationLinks adds nothing,
        /// and help links do nothing.
        /// </summary>
        internal Func<ScribeActionRequest, object, object, CancellationToken, System.Threading.Tasks.Task<ScribeActionResult>> NavigateAsync { get; set; }

        readonly TextBlock _instructions = new TextBlock
        {
            Text = "Ask about Scribe, or tell me what you would like to open.",
            TextWrapping = TextWrapping.Wrap,
            FontSize = 13,
            Margin = new Thickness(0, 0, 0, 2)
        };
        readonly TextBlock _context = new TextBlock
        {
            TextWrapping = TextWrapping.Wrap,
            Foreground = Brushes.DimGray,
            FontSize = 12,
            Margin = new Thickness(0, 6, 0, 8)
        };
        /// <summary>
        /// The length and height limits here apply to Scribe mode; ModeChanged switches to 8000
        /// characters and taller bounds for general mode, and back again.
        /// </summary>
        readonly TextBox _question = new TextBox
        {
            AcceptsReturn = true,
            TextWrapping = TextWrapping.Wrap,
            MinHeight = 90,
            MaxHeight = 150,
            MaxLength = 3000,
            VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
            Padding = new Thickness(8)
        };
        readonly StackPanel _conversation = new StackPanel();
        // General chat keeps its own exchange history as instance state.
        readonly StackPanel _generalConversation = new StackPanel();
        /// <summary>
        /// Holds user and assistant turns that give general chat its follow-up context. Ask trims
        /// it through RecentHistory after each answer, and Clear chat empties it in general mode.
        /// </summary>
        readonly List<GeneralChatTurn> _generalHistory = new List<GeneralChatTurn>();
        readonly StackPanel _mode = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 10, 0, 10) };
        readonly RadioButton _scribeMode = new RadioButton { Content = "Ask about Scribe", IsChecked = true, Margin = new Thickness(0, 0, 5, 0), VerticalContentAlignment = VerticalAlignment.Center };
        readonly RadioButton _generalMode = new RadioButton { Content = "Ask about anything", VerticalContentAlignment = VerticalAlignment.Center };
        readonly TextBlock _inputLabel = new TextBlock { Text = "Your question", Margin = new Thickness(0, 0, 0, 5) };
        readonly TextBlock _conversationNote = new TextBlock { Text = "Each question is independent", FontSize = 11, Foreground = Brushes.DimGray, Margin = new Thickness(0, 6, 0, 8), TextWrapping = TextWrapping.Wrap };
        readonly Button _clear = new Button { Content = "Clear", Margin = new Thickness(8, 0, 0, 0), Padding = new Thickness(12, 5, 12, 5) };
        /// <summary>
        /// Unsent text is kept per mode so switching modes does not lose what was typed;
        /// ModeChanged saves one draft and restores the other.
        /// </summary>
        string _scribeDraft = "";
        string _generalDraft = "";
        readonly TextBlock _status = new TextBlock { TextWrapping = TextWrapping.Wrap, Visibility = Visibility.Collapsed, Margin = new Thickness(0, 8, 0, 0) };
        readonly Button _ask = new Button { Content = "Ask", MinWidth = 70, Padding = new Thickness(12, 5, 12, 5) };
        readonly Button _cancel = new Button { Content = "Stop", Margin = new Thickness(8, 0, 0, 0), Padding = new Thickness(12, 5, 12, 5), IsEnabled = false };
        readonly TextBlock _emptyHint = new TextBlock
        {
            Text = "Answers and suggested actions appear here.", TextWrapping = TextWrapping.Wrap,
            Foreground = new SolidColorBrush(Color.FromRgb(116, 135, 146)), FontSize = 12,
            Margin = new Thickness(0, 8, 0, 0), IsHitTestVisible = false
        };
        /// <summary>
        /// Refreshed on load, on project or lesson change, and on each Scribe-mode Ask; cleared
        /// when no project is open, when a read fails, and on unload.
        /// </summary>
        readonly ProjectStoryboardKnowledgeCache _storyboardKnowledge = new ProjectStoryboardKnowledgeCache();
        readonly StackPanel _working = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 8, 0, 0), Visibility = Visibility.Collapsed };
        readonly TextBlock _elapsed = new TextBlock { Margin = new Thickness(8, 0, 0, 0), VerticalAlignment = VerticalAlignment.Center };
        readonly Stopwatch _clock = new Stopwatch();
        /// <summary>
        /// Ticks once a second only to redraw the label; the elapsed value itself comes from
        /// _clock, so a late tick does not skew the time.
        /// </summary>
        readonly DispatcherTimer _workingTimer = new DispatcherTimer { Interval = TimeSpan.FromSeconds(1) };

        public ScribeHelpPanel()
        {
            // A resource reference rather than a fixed brush, so the background follows the
            // resource if it is replaced later.
            SetResourceReference(BackgroundProperty, "BackgroundMedium");
            Foreground = new SolidColorBrush(Color.FromRgb(32, 59, 68));
            _scribeMode.SetResourceReference(StyleProperty, "ScribeChoiceStyle");
            _generalMode.SetResourceReference(StyleProperty, "ScribeChoiceStyle");
            _ask.SetResourceReference(StyleProperty, "ScribePrimaryButtonStyle");
            _cancel.SetResourceReference(StyleProperty, "ScribeButtonStyle");
            _clear.SetResourceReference(StyleProperty, "ScribeQuietButtonStyle");

            _question.BorderThickness = new Thickness(0);
            _question.Padding = new Thickness(0);
            _question.FontSize = 14;
            _question.Foreground = Foreground;
            _inputLabel.FontWeight = FontWeights.SemiBold;
            _inputLabel.FontSize = 12;
            var root = new DockPanel { Margin = new Thickness(12), LastChildFill = true };
            TextBlock.SetTextAlignment(root, TextAlignment.Left);
            var intro = new StackPanel();
            intro.Children.Add(_instructions);
            AutomationProperties.SetName(_mode, "Assistant mode");
            _mode.Children.Add(_scribeMode);
            _mode.Children.Add(_generalMode);
            intro.Children.Add(_mode);
            _context.Margin = new Thickness(9, 7, 9, 7);
            _context.FontSize = 11.5;
            _context.Foreground = new SolidColorBrush(Color.FromRgb(78, 105, 118));
            intro.Children.Add(new Border
            {
                Background = Brushes.White,
                BorderBrush = new SolidColorBrush(Color.FromRgb(118, 157, 171)),
                BorderThickness = new Thickness(3, 0, 0, 0),
                CornerRadius = new CornerRadius(0, 3, 3, 0),
                Margin = new Thickness(0, 0, 0, 12),
                Child = _context
            });
            DockPanel.SetDock(intro, Dock.Top);
            root.Children.Add(intro);

            var fixedContent = new StackPanel { Margin = new Thickness(0, 0, 0, 12) };
            var composer = new StackPanel();
            composer.Children.Add(_inputLabel);
            composer.Children.Add(_question);
            var composerFrame = new Border { Child = composer };
            composerFrame.SetResourceReference(StyleProperty, "ScribeComposerStyle");
            fixedContent.Children.Add(composerFrame);
            var actions = new WrapPanel
            {
                Orientation = Orientation.Horizontal,
                Margin = new Thickness(0, 8, 0, 0)
            };
            actions.Children.Add(_ask);
            actions.Children.Add(_cancel);
            // Clear is disabled while a request runs, and this check repeats that guard, so a
            // running Ask never appends to a transcript or history that was just emptied.
            _clear.Click += (s, e) =>
            {
                if (_request != null) return;
                ActiveConversation.Children.Clear();
                // Only general mode keeps history; Scribe questions carry no earlier turns, so
                // clearing the transcript is enough there.
                if (IsGeneral) _generalHistory.Clear();
                UpdateEmptyState();
                Status = "Ready";
            };
            actions.Children.Add(_clear);
            fixedContent.Children.Add(actions);
            fixedContent.Children.Add(_status);
            _working.Children.Add(new ProgressBar { IsIndeterminate = true, Width = 70, Height = 6, VerticalAlignment = VerticalAlignment.Center });
            _working.Children.Add(_elapsed);
            fixedContent.Children.Add(_working);
            _workingTimer.Tick += (s, e) => UpdateElapsed();
            fixedContent.Children.Add(_conversationNote);
            fixedContent.Children.Add(new Border { Height = 1, Background = new SolidColorBrush(Color.FromRgb(216, 225, 230)), Margin = new Thickness(0, 2, 0, 10) });
            fixedContent.Children.Add(new TextBlock { Text = "Answers", FontWeight = FontWeights.SemiBold, FontSize = 13 });
            DockPanel.SetDock(fixedContent, Dock.Top);
            root.Children.Add(fixedContent);

            // The transcript is the only area that scrolls. Instructions,
            // context status, the composer, Ask, and live progress remain
            // on-screen while answers, actions, and source links scroll.
            _scroll = new ScrollViewer
            {
                Content = _conversation,
                VerticalScrollBarVisibility = ScrollBarVisibility.Auto,
                HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled
            };
            var scrollHost = new Grid();
            scrollHost.Children.Add(_scroll);
            // Shares the Grid cell with the scroll viewer, so the hint overlays the transcript; it
            // is not hit-testable, so clicks pass through to the content beneath it.
            scrollHost.Children.Add(_emptyHint);
            root.Children.Add(scrollHost);

            Content = root;
            _ask.Click += Ask;
            // Stop only signals the token; the running method's finally block re-enables the
            // controls and clears _request.
            _cancel.Click += (s, e) => { if (_request != null) _request.Cancel(); };
            // Checked fires only for the button that becomes checked, so one switch raises
            // ModeChanged once.
            _scribeMode.Checked += ModeChanged;
            _generalMode.Checked += ModeChanged;
            // Subscribe only while the panel is loaded.
            Loaded += (s, e) =>
            {
                // These subscriptions are made on Loaded and removed on Unloaded, so the events
                // stop reaching the panel while it is not loaded.
                StateData.DatabaseChanged += ContextChanged;
                StateData.LessonChanged += ContextChanged;
                RefreshContext();
                ReadStoryboardKnowledge();
            };
            Unloaded += (s, e) =>
            {
                StateData.DatabaseChanged -= ContextChanged;
                StateData.LessonChanged -= ContextChanged;
                _storyboardKnowledge.Clear();
            };
        }

        /// <summary>
        /// Dispatcher.Invoke runs the refresh on the panel's UI thread and blocks the raising
        /// thread until it finishes, whichever thread raised the event.
        /// </summary>
        void ContextChanged(object sender, EventArgs e)
        {
            Dispatcher.Invoke((Action)(() => { RefreshContext(); ReadStoryboardKnowledge(); }));
        }

        /// <summary>
        /// Returns the refreshed knowledge, or null when no project is open or the read throws. In
        /// both null cases the cache is emptied so stale definitions are not reused.
        /// </summary>
        ProjectStoryboardKnowledge ReadStoryboardKnowledge()
        {
            if (StateData.Database == null)
            {
                _storyboardKnowledge.Clear();
                return null;
            }
            try
            {
                // Read the field descriptions and the lesson's shared storyboard layout.
                return _storyboardKnowledge.Refresh(
                    StateData.Database,
                    ProjectProperties.Templates.ToXmlString(true),
                    ProjectProperties.SbGeneral.GetString("CommonLayout", ""));
            }
            catch (Exception)
            {
                // None of the partial storyboard data is used.
                _storyboardKnowledge.Clear();
                return null;
            }
        }

        /// <summary>
        /// For example, a project titled Intro with no lesson yields "Current project:
        /// Intro\nLesson: No lesson open". A null course description leaves the title part empty,
        /// and any exception falls back to a label without details.
        /// </summary>
        string ContextLabel()
        {
            if (StateData.Database == null) return "No project open";
            try
            {
                return "Current project: " + (StateData.Database.Course.GetCourseDescription(false)?.Title) + "\nLesson: " + (StateData.Lesson?.Title ?? "No lesson open");
            }
            catch { return "Current project open"; }
        }

        /// <summary>
        /// The first line names the AI service and the second gives the project context, or notes
        /// its absence in general mode. Only InvalidOperationException from Load is turned into a
        /// message; other exceptions propagate.
        /// </summary>
        void RefreshContext()
        {
            string service;
            try { service = AskScribeConfiguration.Load(null).DisplayLabel; }
            catch (InvalidOperationException) { service = "Ask Scribe configuration needs attention."; }
            _context.Text = service + "\n" + (IsGeneral ? "Project context is not included." : ContextLabel());
        }

        void ModeChanged(object sender, RoutedEventArgs e)
        {
            // Each mode keeps its own draft while switching.
            if (IsGeneral) _generalDraft = _question.Text; else _scribeDraft = _question.Text;
            _activeMode = _generalMode.IsChecked == true ? 1 : 0;
            _instructions.Text = IsGeneral ? "Ask a question, or paste text to rewrite or summarize." : "Ask about Scribe, or tell me what you would like to open.";
            // Limits follow the mode: 3000 characters in Scribe mode and 8000 in general mode.
            // Assigning a restored draft longer than the new limit is still possible, because
            // MaxLength only restricts typed input.
            _question.MaxLength = IsGeneral ? 8000 : 3000;
            _question.MinHeight = IsGeneral ? 140 : 90;
            _question.MaxHeight = IsGeneral ? 220 : 150;
            _question.Text = IsGeneral ? _generalDraft : _scribeDraft;
            _inputLabel.Text = IsGeneral ? "Your question or text" : "Your question";
            _conversationNote.Text = IsGeneral
                ? "Uses recent conversation for follow-ups. Clear chat starts fresh."
                : "Each question is independent";
            _clear.Content = IsGeneral ? "Clear chat" : "Clear";
            // The scroll viewer shows one transcript at a time; the other keeps its children while
            // it is hidden.
            _scroll.Content = ActiveConversation;
            UpdateEmptyState();
            Status = "Ready";
            RefreshContext();
            _scroll.ScrollToBottom();
        }

        void UpdateElapsed()
        {
            // Formats as minutes and seconds; for example, 75 seconds shows "Working - 1:15".
            _elapsed.Text = "Working - " + _clock.Elapsed.ToString(@"m\:ss");
        }

        /// <summary>
        /// Restarting the stopwatch times each request from zero, and the immediate UpdateElapsed
        /// keeps the previous request's time from showing until the first tick.
        /// </summary>
        void SetWorking(bool working)
        {
            _working.Visibility = working ? Visibility.Visible : Visibility.Collapsed;
            if (working)
            {
                _clock.Restart();
                UpdateElapsed();
                _workingTimer.Start();
            }
            else
            {
                _workingTimer.Stop();
                _clock.Stop();
            }
        }

        // TextBox rather than TextBlock: the reader can select anything that was
        // said or written — including a prompt they want to copy back verbatim —
        // which is not available from a plain label. IsReadOnly rather than
        // disabled, so the text keeps its normal contrast for reading.
        TextBox AddText(string text, bool question = false)
        {
            var box = new TextBox
            {
                Text = text,
                IsReadOnly = true,
                TextWrapping = TextWrapping.Wrap,
                BorderThickness = new Thickness(0),
                Background = question ? new SolidColorBrush(Color.FromRgb(230, 230, 230)) : Brushes.Transparent,
                Padding = question ? new Thickness(9, 7, 9, 7) : new Thickness(0),
                TextAlignment = TextAlignment.Left,
                Foreground = Foreground,
                FontSize = 13,
                Margin = new Thickness(0, 0, 0, 12),
                FontWeight = question ? FontWeights.SemiBold : FontWeights.Normal
            };
            ActiveConversation.Children.Add(box);
            UpdateEmptyState();
            return box;
        }

        // Assistant text goes through the shared Markdown flow formatter.
        RichTextBox AddAnswer(string text)
        {
            var box = MarkdownFlow.CreateViewer(text, true);
            box.FontSize = 13;
            box.Foreground = Foreground;
            box.Document.TextAlignment = TextAlignment.Left;
            box.Margin = new Thickness(0, 0, 0, 12);
            ActiveConversation.Children.Add(box);
            UpdateEmptyState();
            return box;
        }

        /// <summary>
        /// Joins the sources one per line inside an expander, which starts collapsed. The section
        /// is always added to the Scribe transcript.
        /// </summary>
        void AddSourceSection(string header, IEnumerable<string> sources)
        {
            var details = new TextBlock { Text = string.Join("\n", sources), TextWrapping = TextWrapping.Wrap, Foreground = Brushes.DimGray };
            var expander = new Expander
            {
                Header = header,
                Content = details,
                Margin = new Thickness(0, 0, 0, 12)
            };
            expander.SetResourceReference(StyleProperty, "innerExpander");
            _conversation.Children.Add(expander);
        }
        #endregion
        #region Processing
        /// <summary>
        /// Lets the host move keyboard focus to the input box.
        /// </summary>
        public void FocusQuestion()
        {
            _question.Focus();
        }

        /// <summary>
        /// Lets the host stop an in-flight request; this does nothing when the panel is idle.
        /// </summary>
        public void CancelPendingRequest()
        {
            if (_request != null) _request.Cancel();
        }

        /// <summary>
        /// Async void event handler. Every exception is caught inside, and the finally block
        /// restores the idle state whatever the outcome.
        /// </summary>
        async void Ask(object sender, RoutedEventArgs e)
        {
            string question = _question.Text.Trim();
            // Whitespace-only input and clicks while busy are ignored; the source is stored in
            // _request before any await, so a second click sees the panel as busy.
            if (_request != null || question.Length == 0) return;
            var cancellation = new CancellationTokenSource();
            _request = cancellation;
            // The mode is captured once and used for the rest of the request.
            bool general = IsGeneral;
            // Snapshot on the UI thread. Everything below may await background
            // work, and switching projects while it is running must not make
            // follow-up code use the newly selected database or storyboard.
            object database = null, lesson = null, storyboard = null;
            ProjectStoryboardKnowledge definitions = null;
            string context = "Ask about anything";
            // In general mode no project state is captured, so database, lesson, storyboard and
            // definitions stay null.
            if (!general)
            {
                database = StateData.Database; lesson = StateData.Lesson; storyboard = StateData.Storyboard;
                context = ContextLabel();
                definitions = ReadStoryboardKnowledge();
            }
            RefreshContext();
            // The question and the context line are echoed into the transcript before the request
            // starts, so they appear even if the request later fails.
            AddText(question, true);
            AddText(context);
            _question.Clear();
            // Locks the inputs that could start a conflicting request or change the transcript;
            // finally restores them.
            _ask.IsEnabled = false; _cancel.IsEnabled = true; _mode.IsEnabled = false; _clear.IsEnabled = false;
            SetWorking(true);
            Status = "Preparing AI connection...";
            IDisposable runtimeLease = null;
            bool navigated = false;
            try
            {
                // A Progress created on the UI thread posts reports back to that thread. The
                // ReferenceEquals check drops reports that arrive after this request has ended or
                // another has started.
                IProgress<string> progress = new Progress<string>(status =>
                {
                    if (ReferenceEquals(_request, cancellation)) Status = status;
                });
                var configuration = AskScribeConfiguration.Load(null);
                // Task.Run starts the connection work off the UI thread; the await resumes on the
                // UI thread, so the code below can touch controls.
                var session = await System.Threading.Tasks.Task.Run(() => configuration.ConnectAsync(status => progress.Report(status), cancellation.Token));
                // Stored so finally disposes the session on every outcome, including cancellation
                // and errors.
                runtimeLease = session;
                cancellation.Token.ThrowIfCancellationRequested();
                ILocalModelConnection connection = session.Connection;
                Status = "Preparing an answer...";
                HelpAnswer answer;
                if (general)
                {
                    // The history is passed without the current question. Turns are appended only
                    // after the answer arrives without cancellation, so a stopped or failed
                    // question leaves the history unchanged.
                    answer = await new GeneralAssistantService(null, null, connection).AskAsync(question, _generalHistory, status => Status = status, cancellation.Token);
                    cancellation.Token.ThrowIfCancellationRequested();
                    _generalHistory.Add(new GeneralChatTurn("user", question));
                    _generalHistory.Add(new GeneralChatTurn("assistant", answer.Text));
                    // RecentHistory decides how many turns survive; the list is refilled in place
                    // because the field is readonly.
                    var kept = GeneralAssistantService.RecentHistory(_generalHistory);
                    _generalHistory.Clear(); _generalHistory.AddRange(kept);
                }
                else
                {
                    // Tries an action first. The navigator wrapper binds the database and lesson
                    // captured when the question was asked, not whatever is open when the model
                    // asks to navigate.
                    var action = await new ScribeActionService(connection).TryExecuteAsync(question, context, NavigateAsync == null ? null : new Func<ScribeActionRequest, CancellationToken, System.Threading.Tasks.Task<ScribeActionResult>>((request, token) => NavigateAsync(request, database, lesson, token)), status => Status = status, cancellation.Token);
                    // True only when an action ran and succeeded; it suppresses the
                    // project-changed note further down.
                    navigated = action?.Succeeded ?? false;
                    // A non-null result means the question was handled as an action, and its
                    // message becomes the answer with no sources. Null falls through to the help
                    // answer.
                    if (action != null)
                    {
                        answer = new HelpAnswer { Text = action.Message, Sources = new List<HelpReference>() };
                    }
                    else
                    {
                        // The help service receives the directory of the help index, or null when
                        // no index path is available.
                        string commandIndex = HelpProvider.GetHelpIndexPath();
                        // Project reads run on the UI Dispatcher. InvokeAsync yields the
                        // reader's task, which is awaited in turn so the read has finished.
                        answer = await new ScribeHelpService(null, connection)
                            .AskAsync(question, string.IsNullOrEmpty(commandIndex) ? null : System.IO.Path.GetDirectoryName(commandIndex), context,
                                async () => await await Dispatcher.InvokeAsync(() => ReadMediaLocation(database)),
                                status => Status = status, cancellation.Token,
                                async plan => await await Dispatcher.InvokeAsync(() => ProjectKnowledgeSource.ReadAsync(plan, database, lesson, storyboard, cancellation.Token)),
                                definitions);
                    }
                }
                // Checked again after the awaits, so a cancellation requested during the final
                // step adds nothing to the transcript.
                cancellation.Token.ThrowIfCancellationRequested();
                AddAnswer(answer.Text);
                // Added as plain text under the answer when the answer is flagged as truncated.
                if (answer.Truncated) AddText("The response reached its length limit. You can ask 'continue' to extend it.");
                // Navigation links are shown only in Scribe mode.
                if (!general) AddNavigationLinks(answer.NavigationLinks);
                // Each help source becomes a hyperlink; the topic id is copied into a local so
                // each click handler opens its own topic.
                foreach (HelpReference r in answer.Sources)
                {
                    var hyperlink = new Hyperlink(new Run(r.Title)) { ToolTip = "Open supporting help" };
                    hyperlink.SetResourceReference(FrameworkContentElement.StyleProperty, "TextLinkStyle");
                    string id = r.Id;
                    hyperlink.Click += (s, args) => HelpProvider.ShowHelpTopic(id);
                    var block = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 8) };
                    block.Inlines.Add(hyperlink);
                    _conversation.Children.Add(block);
                }
                if (answer.ApplicationSources.Count > 0) AddSourceSection("Lesson sources", answer.ApplicationSources);
                if (answer.ProjectSources.Count > 0) AddSourceSection("Project storyboard definitions", answer.ProjectSources);
                // A modeless panel outlives the load that supplied this request.
                // Never reinterpret the finished answer against a newly opened
                // project's shot/field IDs.
                if (!general && !navigated && (!ReferenceEquals(database, StateData.Database) || !ReferenceEquals(lesson, StateData.Lesson)))
                    AddText("The project or lesson changed while this answer was being prepared. This answer refers to: " + context);
                Status = "Ready";
            }
            catch (OperationCanceledException)
            {
                // When the token was not cancelled, the cancellation came from elsewhere and is
                // reported as a timeout.
                Status = cancellation.IsCancellationRequested ? "Stopped. You can ask another question." : "The AI request timed out. Try a shorter question.";
            }
            catch (HttpRequestException)
            {
                // Connection failures get a fixed message; any other exception shows its own
                // message.
                Status = "Cannot reach Ask Scribe's built-in AI. Try again, or repair the Ask Scribe component if this continues.";
            }
            catch (Exception ex)
            {
                Status = ex.Message;
            }
            finally
            {
                // Disposes the session lease, stops the timer, clears the busy flag, disposes the
                // source, and then re-enables the inputs.
                runtimeLease?.Dispose(); SetWorking(false); _request = null; cancellation.Dispose(); _ask.IsEnabled = true; _cancel.IsEnabled = false; _mode.IsEnabled = true; _clear.IsEnabled = true;
                _scroll.ScrollToBottom();
            }
        }

        /// <summary>
        /// Adds one bold action link per entry, each with an arrow icon and an accessible name
        /// taken from the label. Without a navigator, no links are added at all.
        /// </summary>
        void AddNavigationLinks(IEnumerable<HelpNavigationLink> links)
        {
            if (NavigateAsync == null) return;
            foreach (HelpNavigationLink action in links)
            {
                var link = new Hyperlink { ToolTip = action.ToolTip };
                link.SetResourceReference(FrameworkContentElement.StyleProperty, "ActionLinkStyle");
                AutomationProperties.SetName(link, action.Label);
                var icon = new Path
                {
                    Data = Geometry.Parse("M 1,7 L 12,7 M 7,2 L 12,7 L 7,12"),
                    StrokeThickness = 1.75,
                    StrokeStartLineCap = PenLineCap.Round,
                    StrokeEndLineCap = PenLineCap.Round,
                    StrokeLineJoin = PenLineJoin.Round,
                    Width = 14,
                    Height = 14,
                    IsHitTestVisible = false
                };
                // The stroke is bound to the link's Foreground, so the icon colour follows the
                // link style, including any state changes it applies.
                icon.SetBinding(Shape.StrokeProperty, new System.Windows.Data.Binding("Foreground") { Source = link });
                var iconFrame = new Border
                {
                    Child = icon,
                    CornerRadius = new CornerRadius(3),
                    Padding = new Thickness(3),
                    Margin = new Thickness(0, 0, 7, 0),
                    IsHitTestVisible = false
                };
                iconFrame.SetResourceReference(Border.BackgroundProperty, "ActionLinkIconBackground");
                link.Inlines.Add(new InlineUIContainer(iconFrame) { BaselineAlignment = BaselineAlignment.Center });
                link.Inlines.Add(new Run(action.Label));
                // The click is ignored when the panel is busy or in general mode; the check
                // happens inside NavigateFromHelpLinkAsync.
                link.Click += async (s, e) => await NavigateFromHelpLinkAsync(action);
                var block = new TextBlock { TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 0, 0, 10), FontWeight = FontWeights.SemiBold };
                block.Inlines.Add(link);
                _conversation.Children.Add(block);
            }
            UpdateEmptyState();
        }

        /// <summary>
        /// Runs one navigation using the database and lesson that are open at click time. It shares
        /// the busy flag, controls and progress display with Ask.
        /// </summary>
        async System.Threading.Tasks.Task NavigateFromHelpLinkAsync(HelpNavigationLink link)
        {
            if (IsGeneral || _request != null || NavigateAsync == null) return;
            var cancellation = new CancellationTokenSource();
            _request = cancellation;
            _ask.IsEnabled = false; _cancel.IsEnabled = true; _mode.IsEnabled = false; _clear.IsEnabled = false;
            SetWorking(true);
            Status = "Opening the requested screen...";
            try
            {
                var result = await NavigateAsync(link.CreateRequest(), StateData.Database, StateData.Lesson, cancellation.Token);
                cancellation.Token.ThrowIfCancellationRequested();
                AddText(result.Message);
                // A failure message appears both in the transcript and on the status line; a
                // success returns the status line to idle.
                Status = result.Succeeded ? "Ready" : result.Message;
            }
            catch (OperationCanceledException)
            {
                Status = "Stopped.";
            }
            catch (Exception ex)
            {
                Status = "Could not open that screen: " + ex.Message;
            }
            finally
            {
                _request = null; cancellation.Dispose(); SetWorking(false); _ask.IsEnabled = true; _cancel.IsEnabled = false; _mode.IsEnabled = true; _clear.IsEnabled = true;
                _scroll.ScrollToBottom();
            }
        }

        /// <summary>
        /// Returns a JSON object describing the media folder for the help service. Errors come back
        /// as a single "error" key, and success returns the configured path, the resolved path and
        /// whether the folder exists.
        /// </summary>
        static async Task<JObject> ReadMediaLocation(object expectedDatabase)
        {
            // The database captured at ask time is compared with the current one, so an answer
            // never describes a project opened since.
            if (!ReferenceEquals(expectedDatabase, StateData.Database))
                return new JObject { ["error"] = "The project changed. Ask again for the current project." };
            if (StateData.Database == null) return new JObject { ["error"] = "No project is open." };
            try
            {
                string configured = ProjectProperties.Media.GetString("MediaPath", string.Empty);
                if (string.IsNullOrWhiteSpace(configured))
                    return new JObject { ["error"] = "The project's media path is not set." };
                var detokenizer = new Impression.Components.Detokenizer(StateData.Database);
                // The configured path may contain tokens; detokenizing against the open database
                // produces the filesystem path that is checked below.
                string resolved = detokenizer.DetokenizePath(configured);
                if (string.IsNullOrWhiteSpace(resolved))
                    return new JObject { ["error"] = "The project's media path resolved to an empty location." };
                // A missing media drive should not hold the UI Dispatcher
                // through a slow filesystem timeout.
                bool exists = await System.Threading.Tasks.Task.Run(() => System.IO.Directory.Exists(resolved));
                // For example, a configured path that resolves to an existing folder yields both
                // paths and folder_exists set to true.
                return new JObject { ["configured_path"] = configured, ["resolved_path"] = resolved, ["folder_exists"] = exists };
            }
            catch (Exception ex)
            {
                return new JObject { ["error"] = "Could not resolve the media path: " + ex.Message };
            }
        }

        #endregion
    }
}
