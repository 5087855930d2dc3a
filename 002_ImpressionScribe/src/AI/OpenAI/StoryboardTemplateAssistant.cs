/*
 * A three-page WPF wizard window that collects a storyboard title, category, player type and
 * free-text instructions, sends them to StoryboardTemplateResponsesService for template HTML, and
 * then lets the user edit, load, save or import that HTML. Page one must validate before Next or
 * Generate can go on, and a successful generation fills TemplateEditor and jumps to page three.
 * HasTemplateText is recomputed wherever the editor text changes and is raised through
 * INotifyPropertyChanged, with the window as its own DataContext. Loading a file also parses it
 * with HtmlAgilityPack to fill in the title, category and player selectors. Importing writes the
 * editor text to a temp file, hands it to AssetImporter and can then export the configuration
 * file.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.ComponentModel;
using System.Net.Http;
using OpenAI;
using OpenAI.Responses;
using HtmlAgilityPack;
using Microsoft.Win32;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ImpressionScribe.AI.OpenAI
{
    public partial class StoryboardTemplateAssistant : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Starts as CancellationToken.None and is replaced through Token by the constructor; it is
        /// the token passed to every GenerateAsync call.
        /// </summary>
        private CancellationToken _token = CancellationToken.None;
        /// <summary>
        /// Stays null until InitializeService runs with a non-null Session; OnGenerateClick tries
        /// to create it again before giving up.
        /// </summary>
        private StoryboardTemplateResponsesService _service;
        /// <summary>
        /// One-based page index that only ShowPage writes; the Back and Next clamps keep it within
        /// 1 to 3.
        /// </summary>
        private int _currentPage = 1;
        private bool _hasTemplateText;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Chains with a null session, so no service exists until Session is assigned and Generate
        /// is clicked.
        /// </summary>
        public StoryboardTemplateAssistant()
            : this(null)
        {
        }

        /// <summary>
        /// Order matters: InitializeComponent creates the named controls, Session must be set
        /// before InitializeService reads it, and ShowPage(1) sets the starting visibility and step
        /// labels.
        /// </summary>
        public StoryboardTemplateAssistant(IAiSession session, CancellationToken token = default(CancellationToken))
        {
            InitializeComponent();
            // Points XAML bindings at this window so they can read HasTemplateText and the other
            // public properties.
            DataContext = this;

            Session = session;
            Token = token;

            InitializeService();
            UpdateCategoryState();
            UpdatePlayerDescription();
            ShowPage(1);
        }

        public IAiSession Session { get; set; }

        public CancellationToken Token
        {
            get { return _token; }
            set { _token = value; }
        }

        /// <summary>
        /// Raises PropertyChanged only when the value flips, so edits that keep the editor
        /// non-empty send no further notifications.
        /// </summary>
        public bool HasTemplateText
        {
            get { return _hasTemplateText; }
            private set
            {
                if (_hasTemplateText == value)
                {
                    return;
                }

                _hasTemplateText = value;
                NotifyPropertyChanged("HasTemplateText");
            }
        }

        /// <summary>
        /// ShowPage sets no status text for page one, so the first-page prompt is set here once the
        /// window has loaded.
        /// </summary>
        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            UpdateStatus("Enter a title and choose the category for the storyboard template.");
            TitleBox.Focus();
        }

        private void InitializeService()
        {
            if (Session == null)
            {
                return;
            }

            // The string in the model selector wins; otherwise the session default is used, and
            // "gpt-5" if that is null. This model only goes to the service constructor, because
            // OnGenerateClick picks its own model for each call.
            var selectedModel = ModelSelector?.SelectedItem as string;
            var requestedModel = !string.IsNullOrWhiteSpace(selectedModel)
                ? selectedModel
                : (Session.DefaultModelOrDeployment ?? "gpt-5");
            _service = new StoryboardTemplateResponsesService(Session, requestedModel);
        }

        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            // Clamped so Back on page one stays on page one.
            ShowPage(Math.Max(1, _currentPage - 1));
        }

        private void OnNextClick(object sender, RoutedEventArgs e)
        {
            // Only page one has required fields, so only leaving page one is checked.
            if (_currentPage == 1 && !ValidatePageOne())
            {
                return;
            }

            // Clamped at 3; Next is hidden on page three in any case.
            ShowPage(Math.Min(3, _currentPage + 1));
        }

        /// <summary>
        /// Every failure of the await is caught inside this handler, and the busy indicator is
        /// always cleared in finally.
        /// </summary>
        private async void OnGenerateClick(object sender, RoutedEventArgs e)
        {
            // Covers a Session assigned after construction; the second null check handles a
            // Session that is still missing.
            if (_service == null)
            {
                InitializeService();
            }

            if (_service == null)
            {
                AiMessageBox.Show(this, "AI session is not set.", "Storyboard Template",
                    MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Page-one fields can be changed after moving on, so they are checked again before
            // anything is sent.
            if (!ValidatePageOne())
            {
                return;
            }

            var request = BuildRequest();
            if (string.IsNullOrWhiteSpace(request.Prompt))
            {
                AiMessageBox.Show(this, "Enter final generation instructions on the Prompt and Template Editor page.",
                    "Storyboard Template", MessageBoxButton.OK, MessageBoxImage.Information);
                // Sends the user back to the page that holds PromptBox.
                ShowPage(3);
                return;
            }

            var model = ModelSelector.SelectedItem as string;
            if (string.IsNullOrWhiteSpace(model))
            {
                // This fallback order differs from InitializeService: the first entry in
                // SessionModelList.Models, then the session default, then "gpt-5".
                model = SessionModelList.Models.FirstOrDefault() ?? Session?.DefaultModelOrDeployment ?? "gpt-5";
            }

            // Low stays in effect when the selected item is missing or its Tag is not a
            // ResponseReasoningEffortLevel.
            var reasoningLevel = ResponseReasoningEffortLevel.Low;
            var selectedReasoning = ReasoningSelector.SelectedItem as ComboBoxItem;
            if (selectedReasoning?.Tag is ResponseReasoningEffortLevel)
            {
                reasoningLevel = (ResponseReasoningEffortLevel)selectedReasoning.Tag;
            }

            _busyIndicator.BusyContent = "Generating storyboard template...";
            _busyIndicator.IsBusy = true;
            UpdateStatus("Working on the template spec...");

            try
            {
                var result = await _service.GenerateAsync(request, model, reasoningLevel, _token);
                // A null TemplateHtml becomes an empty editor, which sets HasTemplateText to
                // false.
                TemplateEditor.Text = result.TemplateHtml ?? string.Empty;
                HasTemplateText = !string.IsNullOrWhiteSpace(TemplateEditor.Text);
                UpdateStatus(BuildStatusText(result));
                ShowPage(3);
            }
            catch (OperationCanceledException)
            {
                // Cancellation only updates the status line and shows no dialog.
                UpdateStatus("Template generation was canceled.");
            }
            catch (Exception ex)
            {
                UpdateStatus("Template generation failed.");
                AiMessageBox.Show(this, "Template generation failed:\n" + ex.Message,
                    "Storyboard Template", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                _busyIndicator.IsBusy = false;
                _busyIndicator.BusyContent = null;
            }
        }

        private void OnLoadTemplateClick(object sender, RoutedEventArgs e)
        {
            var dialog = new OpenFileDialog
            {
                Filter = "Storyboard templates (*.template;*.html)|*.template;*.html|All files (*.*)|*.*",
                CheckFileExists = true,
                Multiselect = false
            };

            if (dialog.ShowDialog(this) != true)
            {
                return;
            }

            try
            {
                // Sets the editor text first, so the template is shown even when
                // PopulateFromTemplate finds no metadata, because that method swallows its own
                // errors.
                var templateText = File.ReadAllText(dialog.FileName, Encoding.UTF8);
                TemplateEditor.Text = templateText;
                HasTemplateText = !string.IsNullOrWhiteSpace(templateText);
                PopulateFromTemplate(templateText);
                ShowPage(3);
                UpdateStatus("Loaded " + dialog.FileName);
            }
            catch (Exception ex)
            {
                AiMessageBox.Show(this, "Could not load template:\n" + ex.Message,
                    "Storyboard Template", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void OnSaveTemplateClick(object sender, RoutedEventArgs e)
        {
            var templateText = TemplateEditor.Text ?? string.Empty;
            // With nothing to save, the handler returns without a message.
            if (string.IsNullOrWhiteSpace(templateText))
            {
                return;
            }

            // The suggested name comes from the title through SafeFileName, so "Quiz: Part 1"
            // becomes "Quiz- Part 1.template".
            var dialog = new SaveFileDialog
            {
                Filter = "Storyboard template (*.template)|*.template|HTML files (*.html)|*.html|All files (*.*)|*.*",
                FileName = SafeFileName(TitleBox.Text) + ".template",
                AddExtension = true,
                DefaultExt = ".template"
            };

            if (dialog.ShowDialog(this) != true)
            {
                return;
            }

            try
            {
                // UTF8Encoding(false) writes the file without a byte order mark.
                File.WriteAllText(dialog.FileName, templateText, new UTF8Encoding(false));
                UpdateStatus("Template saved to " + dialog.FileName);
            }
            catch (Exception ex)
            {
                AiMessageBox.Show(this, "Could not save template:\n" + ex.Message,
                    "Storyboard Template", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void OnImportTemplateClick(object sender, RoutedEventArgs e)
        {
            var templateText = TemplateEditor.Text ?? string.Empty;
            if (string.IsNullOrWhiteSpace(templateText))
            {
                return;
            }

            // The confirmation appears only when at least one warning has text; Cancel stops the
            // import and OK goes on.
            var warnings = StoryboardTemplateValidator.Validate(templateText);
            if (warnings.Any(w => !string.IsNullOrWhiteSpace(w)))
            {
                var message = "The template has validation warnings:\n\n" +
                              string.Join("\n", warnings.Select(w => "- " + w)) +
                              "\n\nTry to import it anyway?";
                var result = AiMessageBox.Show(this, message, "Storyboard Template",
                    MessageBoxButton.OKCancel, MessageBoxImage.Warning);
                if (result == MessageBoxResult.Cancel)
                {
                    return;
                }
            }

            // The importer reads from a path, so the text is written under the temp folder first;
            // CreateDirectory does nothing if the folder exists, and a file with the same
            // title-derived name is overwritten.
            var tempFolder = Path.Combine(Path.GetTempPath(), "ImpressionScribe", "GeneratedTemplates");
            Directory.CreateDirectory(tempFolder);
            var tempPath = Path.Combine(tempFolder, SafeFileName(TitleBox.Text) + ".template");
            File.WriteAllText(tempPath, templateText, new UTF8Encoding(false));

            // A false result stops here, before the configuration export is offered.
            var imported = AssetImporter.ImportStoryboardTemplate(tempPath, false);
            if (!imported)
            {
                UpdateStatus("Template import did not complete.");
                return;
            }

            UpdateStatus("Template imported into the current project.");
            var configResult = AiMessageBox.Show(this, "Storyboard imported successfully. Would you like to export the configuration file? (recommended)",
                "Import Status", MessageBoxButton.YesNo, MessageBoxImage.Information);
            // The configuration export is optional and runs only on Yes; the import has already
            // succeeded either way.
            if (configResult != MessageBoxResult.Yes)
            {
                return;
            }

            try
            {
                HelperFunctions.ExportConfigurationFile();
                UpdateStatus("Template imported and the configuration file was updated.");
                AiMessageBox.Show(this, "Configuration export successful.", "Import Status",
                    MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                // The status line still says the import worked, since only the export step failed.
                UpdateStatus("Template imported, but the configuration file could not be updated.");
                AiMessageBox.Show(this, ex.Message, "Export Failed",
                    MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void OnCloseClick(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void OnCategoryChanged(object sender, SelectionChangedEventArgs e)
        {
            UpdateCategoryState();
        }

        /// <summary>
        /// Keeps HasTemplateText in step with manual typing in the editor.
        /// </summary>
        private void OnTemplateTextChanged(object sender, EventArgs e)
        {
            HasTemplateText = !string.IsNullOrWhiteSpace(TemplateEditor.Text);
        }

        /// <summary>
        /// Shows exactly one page, draws the active step label white and the others in a pale tint,
        /// disables Back on page one, and swaps Next for Generate on page three.
        /// </summary>
        private void ShowPage(int page)
        {
            _currentPage = page;
            PageOne.Visibility = page == 1 ? Visibility.Visible : Visibility.Collapsed;
            PageTwo.Visibility = page == 2 ? Visibility.Visible : Visibility.Collapsed;
            PageThree.Visibility = page == 3 ? Visibility.Visible : Visibility.Collapsed;

            StepOneLabel.Foreground = page == 1 ? Brushes.White : new SolidColorBrush(Color.FromRgb(221, 239, 239));
            StepTwoLabel.Foreground = page == 2 ? Brushes.White : new SolidColorBrush(Color.FromRgb(221, 239, 239));
            StepThreeLabel.Foreground = page == 3 ? Brushes.White : new SolidColorBrush(Color.FromRgb(221, 239, 239));

            BackButton.IsEnabled = page > 1;
            NextButton.Visibility = page < 3 ? Visibility.Visible : Visibility.Collapsed;
            GenerateButton.Visibility = page == 3 ? Visibility.Visible : Visibility.Collapsed;

            if (page == 2)
            {
                UpdateStatus("Narrow the template request for this category.");
            }
            else if (page == 3)
            {
                UpdateStatus("Generate into the editor, or edit/load a template directly before saving or importing.");
            }
        }

        private void UpdateCategoryState()
        {
            // Returns early while controls are still null, as can happen when selection events
            // fire during InitializeComponent.
            if (QuestionSubtypePanel == null || CategorySelector == null)
            {
                return;
            }

            // Only the value "question", in any case, enables the subtype panel; other categories
            // disable it and dim it to 0.45 opacity, but BuildRequest still reads the subtype
            // selector.
            var isQuestion = string.Equals(CategorySelector.SelectedValue as string, "question",
                StringComparison.OrdinalIgnoreCase);
            QuestionSubtypePanel.IsEnabled = isQuestion;
            QuestionSubtypePanel.Opacity = isQuestion ? 1.0 : 0.45;
        }

        private void OnPlayerChanged(object sender, SelectionChangedEventArgs e)
        {
            UpdatePlayerDescription();
        }

        private void UpdatePlayerDescription()
        {
            if (PlayerDescriptionText == null || PlayerSelector == null)
            {
                return;
            }

            // The selected value may be null when nothing is chosen, and is passed to
            // DescriptionFor as it is.
            PlayerDescriptionText.Text = StoryboardTemplatePlayers.DescriptionFor(PlayerSelector.SelectedValue as string);
        }

        /// <summary>
        /// Checks the title before the category, so only the first problem is reported; each
        /// failure returns to page one so the field can be seen.
        /// </summary>
        private bool ValidatePageOne()
        {
            if (string.IsNullOrWhiteSpace(TitleBox.Text))
            {
                AiMessageBox.Show(this, "Enter a storyboard title.", "Storyboard Template",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                ShowPage(1);
                TitleBox.Focus();
                return false;
            }

            if (string.IsNullOrWhiteSpace(CategorySelector.SelectedValue as string))
            {
                AiMessageBox.Show(this, "Select a category.", "Storyboard Template",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                ShowPage(1);
                return false;
            }

            return true;
        }

        private StoryboardTemplateGenerationRequest BuildRequest()
        {
            // Joins the two boxes under headings; a purpose of "Teach X" with empty details gives
            // "Purpose or goal:\nTeach X\n\nInteraction details:\n".
            var interaction = "Purpose or goal:\n" + (PurposeBox.Text ?? string.Empty) +
                              "\n\nInteraction details:\n" + (InteractionBox.Text ?? string.Empty);

            // Sends the current editor text as ExistingTemplateHtml; VisualStyle takes the combo
            // item's display content, not its Tag.
            return new StoryboardTemplateGenerationRequest
            {
                Title = TitleBox.Text,
                Category = CategorySelector.SelectedValue as string,
                Subtype = QuestionSubtypeSelector.SelectedValue as string,
                PlayerType = PlayerSelector.SelectedValue as string,
                Prompt = PromptBox.Text,
                InteractionDetails = interaction,
                EditorFieldsHint = FieldsBox.Text,
                VisualStyle = (VisualStyleSelector.SelectedItem as ComboBoxItem)?.Content?.ToString(),
                ExistingTemplateHtml = TemplateEditor.Text
            };
        }

        private void PopulateFromTemplate(string template)
        {
            try
            {
                // Runs before the document is built, so the parse below uses whatever settings it
                // applies.
                TemplateParser.ConfigureHtmlAgilityPackForTemplates();
                var doc = new HtmlDocument
                {
                    OptionWriteEmptyNodes = true,
                    OptionOutputOriginalCase = true
                };
                doc.LoadHtml(template ?? string.Empty);

                var parsedTitle = TemplateParser._getTitle(doc);
                // The parser's "Title is missing or Empty" text is treated as no title, so the
                // user's title is kept.
                if (!string.IsNullOrWhiteSpace(parsedTitle) && parsedTitle != "Title is missing or Empty")
                {
                    TitleBox.Text = parsedTitle;
                }

                // The category comes from the category attribute of the Layout element under
                // storyboard-definition; if it is missing, null leaves the selector unchanged.
                var layoutNode = doc.DocumentNode.SelectSingleNode("//storyboard-definition/Layout");
                var category = layoutNode?.GetAttributeValue("category", null);
                SelectComboByValue(CategorySelector, category);

                var player = DetectPlayerType(template);
                SelectComboByValue(PlayerSelector, player);
            }
            catch
            {
                // The editor still displays the loaded template even if metadata extraction fails.
            }
        }

        /// <summary>
        /// Finds the first of a fixed list of player names in the raw text, ignoring case;
        /// BasePlayer is checked last, so text naming both bcf.MatchingPlayer and bcf.BasePlayer
        /// gives "MatchingPlayer", and no match gives null.
        /// </summary>
        private static string DetectPlayerType(string template)
        {
            var text = template ?? string.Empty;
            if (text.IndexOf("bcf.MultipleChoicePlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "MultipleChoicePlayer";
            if (text.IndexOf("bcf.MultipleSelectPlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "MultipleSelectPlayer";
            if (text.IndexOf("bcf.MatchingPlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "MatchingPlayer";
            if (text.IndexOf("bcf.CanvasPlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "CanvasPlayer";
            if (text.IndexOf("bcf.SimulationPlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "SimulationPlayer";
            if (text.IndexOf("bcf.MenuPlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "MenuPlayer";
            if (text.IndexOf("bcf.BasePlayer", StringComparison.OrdinalIgnoreCase) >= 0) return "BasePlayer";
            return null;
        }

        /// <summary>
        /// Matches on each ComboBoxItem's Tag, ignoring case, and selects the first match; other
        /// item types are skipped, and with no match the selection stays as it was.
        /// </summary>
        private void SelectComboByValue(ComboBox comboBox, string value)
        {
            if (comboBox == null || string.IsNullOrWhiteSpace(value))
            {
                return;
            }

            foreach (var item in comboBox.Items.OfType<ComboBoxItem>())
            {
                if (string.Equals(item.Tag?.ToString(), value, StringComparison.OrdinalIgnoreCase))
                {
                    comboBox.SelectedItem = item;
                    if (comboBox == PlayerSelector)
                    {
                        // Refreshes the player description right after changing the player
                        // selection in code.
                        UpdatePlayerDescription();
                    }

                    return;
                }
            }
        }

        /// <summary>
        /// Uses the trimmed summary or a default line, then adds a Warnings block with blank
        /// entries dropped and duplicates removed; the summary "Done" with warnings ["a", "a"]
        /// gives "Done", "Warnings:" and "- a" on separate lines.
        /// </summary>
        private static string BuildStatusText(StoryboardTemplateGenerationResult result)
        {
            var builder = new StringBuilder();
            if (!string.IsNullOrWhiteSpace(result?.Summary))
            {
                builder.Append(result.Summary.Trim());
            }
            else
            {
                builder.Append("Template generated into the editor.");
            }

            if (result?.Warnings != null && result.Warnings.Count > 0)
            {
                builder.AppendLine();
                builder.AppendLine("Warnings:");
                foreach (var warning in result.Warnings.Where(w => !string.IsNullOrWhiteSpace(w)).Distinct())
                {
                    builder.AppendLine("- " + warning.Trim());
                }
            }

            return builder.ToString();
        }

        private void UpdateStatus(string message)
        {
            // Checked for null because the constructor's early calls may come before StatusText
            // exists.
            if (StatusText != null)
            {
                StatusText.Text = message ?? string.Empty;
            }
        }

        /// <summary>
        /// A blank title becomes "generated-template"; otherwise the trimmed title has each
        /// character the platform forbids in file names replaced by '-'.
        /// </summary>
        private static string SafeFileName(string value)
        {
            var name = string.IsNullOrWhiteSpace(value) ? "generated-template" : value.Trim();
            foreach (var c in Path.GetInvalidFileNameChars())
            {
                name = name.Replace(c, '-');
            }

            return name;
        }

        private void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
