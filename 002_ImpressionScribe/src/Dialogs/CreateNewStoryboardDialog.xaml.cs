/*
 * Builds a new storyboard template file from an embedded template chosen by player type.
 * OnCreateClick calls CreateTemplate, which validates the title, class name and filename, and asks
 * before overwriting an existing file. It then loads the embedded template text, fills in the
 * placeholders and registers a layout from the storyboard-definition element with LayoutManager.
 * Finally it writes the file as UTF-8 and records its full path. A non-empty TemplatePath marks
 * success, and only then is DialogResult set and the window closed. Any exception becomes an error
 * box, and the dialog stays open.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using Impression.DB;
using Impression.Editors.DataEditors;
using ImpressionScribe.UserControls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for CreateNewStoryboardDialog.xaml
    /// </summary>
    public partial class CreateNewStoryboardDialog : System.Windows.Window
    {
        private string _localPath = SystemDefaults.SYSTEM_TEMPLATE_FOLDER;
        private string _projectPath = ProjectProperties.TemplatesFolder;
        private string _templatePath = "";

        public List<SaveLocation> Savelocations = new List<SaveLocation>();

        /// <summary>
        /// Manifest resource names of the embedded templates, one per player type, selected in
        /// getBlankTemplateByPlayerType.
        /// </summary>
        private readonly string TEMPLATE_BASE = "ImpressionScribe.Templates.base.template";
        private readonly string TEMPLATE_MULTIPLE_CHOICE = "ImpressionScribe.Templates.multiple-choice.template";
        private readonly string TEMPLATE_MATCHING = "ImpressionScribe.Templates.matching.template";
        private readonly string TEMPLATE_MULTIPLE_SELECT = "ImpressionScribe.Templates.multiple-select.template";
        private readonly string TEMPLATE_CANVAS = "ImpressionScribe.Templates.canvas.template";
        private readonly string TEMPLATE_MENU = "ImpressionScribe.Templates.menu.template";
        private readonly string TEMPLATE_SIMULATION = "ImpressionScribe.Templates.simulation.template";

        /// <summary>
        /// Owner is set before InitializeComponent so CenterOwner can place the window; DataContext
        /// = this lets XAML bind to this window's properties.
        /// </summary>
        public CreateNewStoryboardDialog(Window myOwner)
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = myOwner;

            InitializeComponent();

            this.DataContext = this;
        }

        /// <summary>
        /// While TemplatesFolder is still null, bindings get an empty string instead of null.
        /// </summary>
        public string DefaultTemplatePath
        {
            get
            {
                if(ProjectProperties.TemplatesFolder == null)
                    return "";  // Initialise controls is too soon
                else
                    return ProjectProperties.TemplatesFolder;
            }
        }

        /// <summary>
        /// Stays empty until CreateTemplate has written a file, so a non-empty value means the file
        /// exists on disk.
        /// </summary>
        public string TemplatePath
        {
            get
            {
                return _templatePath;
            }
        }

        private void OnCreateClick(object sender, RoutedEventArgs e)
        {
            try
            {
                CreateTemplate();
                // An empty path here means the user cancelled the overwrite prompt, and no error
                // is shown.
                if (string.IsNullOrEmpty(_templatePath))
                    return;
                try
                {
                    DialogResult = true;
                }
                catch (Exception ee)
                {
                    MessageBox.Show(ee.Message, " Error");
                    // May fail if not shown as dialog
                }
                Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Every failure is rethrown as a plain Exception that carries only the message, so
        /// OnCreateClick's catch reports it. Nothing is written until all checks pass.
        /// </summary>
        private void CreateTemplate()
        {
            try
            {
                var templatePath = NewTemplateFolderPicker.FolderPath;
                var templateTitle = txtStoryboardTitle.Text.ToString();

                if (!string.IsNullOrEmpty(templateTitle))
                {
                    // ".template" is appended to whatever was typed; for example "quiz" becomes
                    // "quiz.template".
                    var templateFilename = txtTemplateFilename.Text + ".template";
                    var title = txtStoryboardTitle.Text;
                    var className = txtClassName.Text;

                    // Validate template title
                    Regex titleRegex = new Regex(@"^[-a-zA-Z0-9 ]*$");
                    // Allows only letters, digits, hyphens and spaces. "Unit 1 - Intro" passes and
                    // "Quiz!" fails. The title cannot be empty here because of the enclosing
                    // check.
                    if (!titleRegex.IsMatch(title))
                        throw new Exception("The title for this template is not valid.");


                    // Validate class name
                    Regex classNameRegex = new Regex(@"^[A-Za-z_\$][\w\$]*$");
                    // The class name must start with a letter, underscore or $, followed by word
                    // characters or $. "$quiz_1" passes and "1quiz" fails. In .NET, \w also
                    // matches Unicode letters and digits.
                    if (!classNameRegex.IsMatch(className))
                        throw new Exception("The class name for this template is not valid.");

                    // Check if class name is a reserved word
                    var reservedWords = new HashSet<string>
                    {
                        "class", "function", "const", "let", "var", "return", "if", "else", "while", "do", "for",
                        "switch", "case", "break", "continue", "try", "catch", "finally", "throw", "new", "delete",
                        "typeof", "instanceof", "void", "this", "super", "extends", "export", "import", "default",
                        "yield", "async", "await", "static", "public", "private", "protected", "package", "interface",
                        "implements", "enum", "true", "false", "null", "undefined", "NaN", "Infinity", "arguments",
                        "eval", "with"
                    };
                    // HashSet<string> compares case-sensitively by default, so "Class" is accepted
                    // while "class" is rejected.
                    if (reservedWords.Contains(className))
                        throw new Exception("The class name for this template is not valid.");


                    // Validate template filename
                    if (templateFilename.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                        throw new Exception("The filename for this template is not a valid Windows filename.");

                    // Check if template already exists
                    if (File.Exists(Path.Combine(templatePath, templateFilename)))
                    {
                        // Returns without throwing or setting the template path, so OnCreateClick
                        // leaves the dialog open and no file is written.
                        if (MessageBox.Show(
                                "A template with this name already exists.  Would you like to overwrite the existing template?",
                                "Overwrite template", MessageBoxButton.OKCancel, MessageBoxImage.Warning) ==
                            MessageBoxResult.Cancel)
                            return;
                    }

                    // Get template contents

                    var selectedPlayerType = PlayersList.SelectedItem as ListBoxItem;
                    // The selected ListBoxItem's Name must equal one of the player-type cases.
                    // With no selection the cast gives null, and reading Name throws, which
                    // surfaces as an error box.
                    string xmlContent = getBlankTemplateByPlayerType(selectedPlayerType.Name);
                    // Placeholders are replaced in the raw text before parsing, so both the
                    // registered layout and the written file contain the real title and class
                    // name.
                    xmlContent = xmlContent.Replace("%STORYBOARD_TITLE%", templateTitle);
                    xmlContent = xmlContent.Replace("%CLASS_NAME%", className);

                    // Create new HtmlDocument
                    var xmlDoc = new HtmlAgilityPack.HtmlDocument();
                    xmlDoc.LoadHtml(xmlContent);
                    // These options are set before InnerHtml is read below, so the extracted
                    // markup keeps empty-node closing and original tag case.
                    xmlDoc.OptionWriteEmptyNodes = true;
                    xmlDoc.OptionOutputOriginalCase = true;

                    // Get the content we want by selecting the storyboard-definition xml-node
                    var node = xmlDoc.DocumentNode.SelectSingleNode("//storyboard-definition");

                    // Add the new layout
                    LayoutManager.AddLayout(new LayoutDefinition(TemplateParser._getTitle(xmlDoc), node.InnerHtml,
                        templateFilename));

                    // Write to file
                    string fullTemplateFilename = Path.Combine(templatePath, templateFilename);

                    // File.WriteAllText does not create folders, so a missing folder is reported
                    // here with its path.
                    if (!new DirectoryInfo(templatePath).Exists)
                    {
                        throw new Exception("Cannot find folder: " + templatePath);
                    }

                    // Write to destination as UTF-8
                    File.WriteAllText(fullTemplateFilename, xmlContent, System.Text.Encoding.UTF8);

                    // Save template path to dialog object
                    _templatePath = fullTemplateFilename;
                }
                else
                {
                    throw new Exception("Storyboard title is empty.");
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        private static bool IsValidStartChar(char c)
        {
            // A char's maximum value is 65535, so the range test amounts to c >= 128. Any
            // non-ASCII character counts as valid alongside letters and '_'.
            return char.IsLetter(c) || c == '_' || (c >= 128 && c <= 65535);
        }

        private static bool IsValidChar(char c)
        {
            // Same as IsValidStartChar, but digits are also allowed.
            return char.IsLetterOrDigit(c) || c == '_' || (c >= 128 && c <= 65535);
        }

        /// <summary>
        /// Maps a ListBoxItem name to its embedded template text. An unmatched name leaves resource
        /// empty, so the stream lookup fails. The catch then shows a message and returns "", and
        /// the caller fails to find storyboard-definition.
        /// </summary>
        private string getBlankTemplateByPlayerType(string playerType)
        {
            try
            {
                string resource = "";
                switch (playerType)
                {
                    case "MultipleChoicePlayer":
                        resource = TEMPLATE_MULTIPLE_CHOICE;
                        break;

                    case "MultipleSelectPlayer":
                        resource = TEMPLATE_MULTIPLE_SELECT;
                        break;

                    case "MatchingPlayer":
                        resource = TEMPLATE_MATCHING;
                        break;

                    case "BasePlayer":
                        resource = TEMPLATE_BASE;
                        break;

                    case "CanvasPlayer":
                        resource = TEMPLATE_CANVAS;
                        break;

                    case "SimulationPlayer":
                        resource = TEMPLATE_SIMULATION;
                        break;

                    case "MenuPlayer":
                        resource = TEMPLATE_MENU;
                        break;
                }

                var assembly = System.Reflection.Assembly.GetExecutingAssembly();
                return new StreamReader(assembly.GetManifestResourceStream(resource)).ReadToEnd();
            }
            catch
            {
                MessageBox.Show("Error accessing template resource.");
            }

            return "";
        }
    }
}
