/*
 * Loads a template file through TemplateParser into a window that shows one editor per named tab
 * for layout, HTML, styles and code, and saves their content back either all at once or one editor
 * at a time. The template, the four editor instances and a title-changed flag are shared state:
 * LoadTemplate creates the editors, HasChanges reads all of them, and the save paths clear their
 * change flags. The create, open, close and window-closing paths share one prompt pattern: Yes
 * saves and stops if the save fails, No discards, Cancel stops. Full saves and layout-only saves
 * raise TemplateChanged so listeners can pick up the new title, layout and path.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Input;
using System.ComponentModel;
using Microsoft.Win32;

using ImpressionScribe.Properties;
using ImpressionScribe.UserControls;
using System.Diagnostics;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for TemplateEditor.xaml.
    /// </summary>
    public partial class TemplateEditor : Window, INotifyPropertyChanged
    {
        #region Delegates

        /// <summary>
        /// Raised after Save, after Save As and after a layout-only editor save, carrying the
        /// template title, the layout string and the template path; saves from the HTML, code or
        /// style editors do not raise it.
        /// </summary>
        public event TemplateChangedEventHandler? TemplateChanged;

        #endregion

        #region Variables

        /// <summary>
        /// Kept null until a template is created or opened, and set back to null on close; assign
        /// it through CurrentTemplate so that bindings are notified.
        /// </summary>
        TemplateParser _currentTemplate;
        /// <summary>
        /// Each editor field is created by LoadTemplate for its matching tab and replaced with a
        /// new instance on every load.
        /// </summary>
        LayoutEditor _layoutEditor;
        HtmlEditor _htmlEditor;
        StyleEditor _styleEditor;
        CodeEditor _codeEditor;

        /// <summary>
        /// Title edits are not tracked by any of the editors, so this flag is what lets HasChanges
        /// count them; every successful full save clears it.
        /// </summary>
        bool _titleHasChanged = false;

        #endregion

        #region Constructor

        public TemplateEditor()
        {
            InitializeComponent();

            // Bindings in the window's XAML resolve against the window itself, so CurrentTemplate,
            // TemplateTitle and TemplateType can be bound to directly.
            this.DataContext = this;
            NotifyPropertyChanged(nameof(HasChanges));
        }

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);

            // Runs in OnSourceInitialized, the first point at which the window has a native
            // handle, and restores the placement stored in the MainWindowPlacement setting.
            WindowPlacement.SetPlacement(this, ImpressionScribe.Properties.Settings.Default.MainWindowPlacement);
        }

        #endregion

        #region Properties

        /// <summary>
        /// The currently loaded template.
        /// </summary>
        public TemplateParser CurrentTemplate
        {
            get
            {
                return _currentTemplate;
            }
            set
            {
                // TemplateType and TemplateTitle have no backing fields and read from
                // _currentTemplate, so replacing the template also raises change notices for both
                // of them.
                _currentTemplate = value;
                NotifyPropertyChanged(nameof(CurrentTemplate));
                NotifyPropertyChanged(nameof(TemplateType));
                NotifyPropertyChanged(nameof(TemplateTitle));
            }
        }

        /// <summary>
        /// The title of the currently loaded template.
        /// </summary>
        public string TemplateTitle
        {
            get
            {
                // Falls back to an empty string when no template is loaded, which shows a blank
                // title instead of failing.
                if (_currentTemplate != null)
                    return _currentTemplate.GetTitle();
                return "";
            }
            set
            {
                // A write made while no template is loaded is dropped, and the change flag stays
                // unset.
                if (_currentTemplate == null)
                    return;

                // Flags an unsaved change, so the close, new and open paths will offer to save.
                _titleHasChanged = true;
                _currentTemplate.SetTitle(value);
            }
        }

        /// <summary>
        /// The type of the current template.
        /// </summary>
        public string TemplateType
        {
            get
            {
                string templateType = "";
                // Stays an empty string when no template is loaded.
                if (_currentTemplate != null)
                    templateType = _currentTemplate.GetTitle();
                return templateType;
            }
        }

        /// <summary>
        /// Does the editor have unsaved changes?
        /// </summary>
        bool HasChanges
        {
            get
            {
                // With no template loaded there is nothing to save, so close, new and open skip
                // their save prompt.
                if (_currentTemplate == null)
                    return false;

                // True if the title flag or any editor that has been created reports changes; an
                // editor that is still null counts as unchanged. For example, an unchanged title
                // with only the style editor edited gives true.
                bool hasChanges = false;
                if (_titleHasChanged == true)
                    hasChanges = true;

                if (_layoutEditor != null)
                {
                    if (_layoutEditor.HasChanges == true)
                        hasChanges = true;
                }
                if (_htmlEditor != null)
                {
                    if (_htmlEditor.HasChanges == true)
                        hasChanges = true;
                }
                if (_codeEditor != null)
                {
                    if (_codeEditor.HasChanges == true)
                        hasChanges = true;
                }
                if (_styleEditor != null)
                {
                    if (_styleEditor.HasChanges == true)
                        hasChanges = true;
                }
                return hasChanges;
            }
        }

        #endregion

        #region Interface Implementation

        public event PropertyChangedEventHandler? PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            // Raises the event only when something is subscribed; info must be the property name
            // that the bindings listen for.
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        #endregion

        #region Event handlers

        private void OnCreateNewTemplate(object sender, ExecutedRoutedEventArgs e)
        {
            CreateNewTemplate();
        }

        /// <summary>
        /// The paired overloads let the same action be wired to a routed command binding and to a
        /// plain click handler.
        /// </summary>
        private void OnCreateNewTemplate(object sender, RoutedEventArgs e)
        {
            CreateNewTemplate();
        }

        private void OnOpenTemplate(object sender, ExecutedRoutedEventArgs e)
        {
            OpenTemplate();
        }

        private void OnOpenTemplate(object sender, RoutedEventArgs e)
        {
            OpenTemplate();
        }

        private void OnSaveSelected(object sender, ExecutedRoutedEventArgs e)
        {
            SaveTemplate();
        }

        private void OnSaveSelectedAs(object sender, ExecutedRoutedEventArgs e)
        {
            // Save As needs template administrator rights and a loaded template before it
            // validates the layout and asks for a file name.
            if (!AssetImporter.RequireTemplateAdministrator())
                return;

            if (_layoutEditor == null || _currentTemplate == null)
                return;

            // Only invalid markup that is not blank blocks the save. For example, LayoutString ""
            // with LayoutIsValid false passes on to the dialog, while "<x" that fails validation
            // selects tab 0 and shows the error.
            if (!_layoutEditor.LayoutIsValid && !string.IsNullOrWhiteSpace(_layoutEditor.LayoutString))
            {
                Tabs.SelectedIndex = 0;
                MessageBox.Show("Layout markup contains errors.  Markup must validate before saving.\n\nError: " + _layoutEditor.ValidationErrorMessage, "Validation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return;
            }

            SaveFileDialog sfd = new SaveFileDialog();
            // Starts in the project templates folder, or in the system template folder when that
            // setting is null or empty.
            sfd.InitialDirectory = String.IsNullOrEmpty(ProjectProperties.TemplatesFolder) ? SystemDefaults.SYSTEM_TEMPLATE_FOLDER : ProjectProperties.TemplatesFolder;
            sfd.Filter = "Html file (*.template)|*.template";
            if ((bool)sfd.ShowDialog())
            {
                // Writes the content of all four editors to the chosen file, then clears every
                // change flag so HasChanges reads false afterwards.
                CurrentTemplate.SaveAll(_layoutEditor.GetContent(), _htmlEditor.GetContent(), _styleEditor.GetContent(), _codeEditor.GetContent(), sfd.FileName);
                _layoutEditor.HasChanges = false;
                _htmlEditor.HasChanges = false;
                _styleEditor.HasChanges = false;
                _codeEditor.HasChanges = false;
                _titleHasChanged = false;
                if (TemplateChanged != null)
                    TemplateChanged(this, new TemplateChangedEventArgs(_currentTemplate.GetTitle(), _layoutEditor.LayoutString, _currentTemplate.Path));
            }
        }

        private void OnImportTemplate(object sender, ExecutedRoutedEventArgs e)
        {
            // Hands the import off entirely; the template open in this editor is not changed.
            AssetImporter.ImportStoryboardTemplate();
        }

        private void OnCloseTemplate(object sender, ExecutedRoutedEventArgs e)
        {
            if (this.HasChanges == true)
            {
                string message = "You have unsaved changes.  Would you like to save now?";
                string caption = "Save Warning";
                MessageBoxButton msbtn = MessageBoxButton.YesNoCancel;
                MessageBoxImage icon = MessageBoxImage.Exclamation;
                MessageBoxResult resultBtn = MessageBox.Show(message, caption, msbtn, icon);
                if (resultBtn == MessageBoxResult.Yes)
                {
                    if (this.SaveTemplate() == false)
                        return;
                }
                else if (resultBtn == MessageBoxResult.Cancel)
                    return;
            }
            // HasChanges reads false from here on, because it checks _currentTemplate first, even
            // though the editor fields still hold the old instances while the tabs are emptied.
            CurrentTemplate = null;
            foreach (TabItem ti in Tabs.Items)
            {
                ti.Content = null;
            }
        }

        private void OnExitWindow(object sender, RoutedEventArgs e)
        {
            // Close raises Closing, so OnWindowClosing runs its save prompt before the window goes
            // away.
            this.Close();
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            // No layout editor means no template has been loaded yet, so the window closes without
            // a prompt.
            if (_layoutEditor == null)
                return;
            if (this.HasChanges == true)
            {
                string message = "You have unsaved changes.  Would you like to save now?";
                string caption = "Save Warning";
                MessageBoxButton msbtn = MessageBoxButton.YesNoCancel;
                MessageBoxImage icon = MessageBoxImage.Exclamation;
                MessageBoxResult resultBtn = MessageBox.Show(message, caption, msbtn, icon);
                if (resultBtn == MessageBoxResult.Yes)
                {
                    // Setting Cancel keeps the window open when the save returns false, whether
                    // from missing rights or a failed layout validation.
                    if (this.SaveTemplate() == false)
                        e.Cancel = true;
                }
                else if (resultBtn == MessageBoxResult.Cancel)
                    e.Cancel = true;
            }
        }

        /// <summary>
        /// Writes only the part belonging to the editor that asked, chosen by the sender's type;
        /// only a layout save raises TemplateChanged.
        /// </summary>
        private void OnSaveEditor(object sender, EditorSaveRequestEventArgs e)
        {
            if (!AssetImporter.RequireTemplateAdministrator())
                return;

            if (sender is LayoutEditor)
            {
                _currentTemplate.SaveLayout(_layoutEditor.GetContent());
                if (TemplateChanged != null)
                    TemplateChanged(this, new TemplateChangedEventArgs(_currentTemplate.GetTitle(), _layoutEditor.LayoutString, _currentTemplate.Path));
            }
            else if (sender is HtmlEditor)
            {
                _currentTemplate.SaveHtml(_htmlEditor.GetContent());
            }
            else if (sender is CodeEditor)
            {
                _currentTemplate.SaveCode(_codeEditor.GetContent());
            }
            else if (sender is StyleEditor)
            {
                _currentTemplate.SaveStyles(_styleEditor.GetContent());
            }
        }

        private void OnTabChanged(object sender, SelectionChangedEventArgs args)
        {
            DisplayTabContent();
        }

        /// <summary>
        /// TextChanged also fires when the text is set in code or by a binding, so any change to
        /// the title box sets the flag.
        /// </summary>
        private void OnTitleChanged(object sender, TextChangedEventArgs e)
        {
            // Track that the title has changed since we've changed methods of getting/saving it
            _titleHasChanged = true;
        }

        #endregion

        #region Functions

        private void CreateNewTemplate()
        {
            if (this.HasChanges == true)
            {
                string message = "You have unsaved changes.  Would you like to save now?";
                string caption = "Template Save Warning";
                MessageBoxButton msbtn = MessageBoxButton.YesNoCancel;
                MessageBoxImage icon = MessageBoxImage.Exclamation;
                MessageBoxResult resultBtn = MessageBox.Show(message, caption, msbtn, icon);
                if (resultBtn == MessageBoxResult.Yes)
                {
                    if (this.SaveTemplate() == false)
                        return;
                }
                else if (resultBtn == MessageBoxResult.Cancel)
                    return;
            }
            // The dialog is given this window; a template is loaded only when DialogResult is
            // true, so cancelling keeps the current one.
            CreateNewStoryboardDialog template = new CreateNewStoryboardDialog(this);
            template.ShowDialog();

            if (template.DialogResult.HasValue)
            {
                if (template.DialogResult.Value)
                {
                    LoadTemplate(template.TemplatePath);
                }
            }
        }

        private void OpenTemplate()
        {
            if (this.HasChanges == true)
            {
                string message = "You have unsaved changes.  Would you like to save now?";
                string caption = "Template Save Warning";
                MessageBoxButton msbtn = MessageBoxButton.YesNoCancel;
                MessageBoxImage icon = MessageBoxImage.Exclamation;
                MessageBoxResult resultBtn = MessageBox.Show(message, caption, msbtn, icon);
                if (resultBtn == MessageBoxResult.Yes)
                {
                    if (this.SaveTemplate() == false)
                        return;
                }
                else if (resultBtn == MessageBoxResult.Cancel)
                    return;
            }
            // Configure , create, and show open template dialog box
            OpenFileDialog dlg = new OpenFileDialog();
            dlg.DefaultExt = ".template";
            dlg.Filter = "Template Files (*.template)|*.template";
            // Starts in the folder last used to open a template, or in the system template folder
            // when none is stored.
            dlg.InitialDirectory = string.IsNullOrWhiteSpace(Settings.Default.UserTemplatesFolder) ? SystemDefaults.SYSTEM_TEMPLATE_FOLDER : Settings.Default.UserTemplatesFolder;

            // Show open file dialog box
            bool? result = dlg.ShowDialog();

            // Process open file dialog box results
            if (result == true)
            {
                // Open document
                string filename = dlg.FileName;

                // Parses the file once only to check that it is valid; an invalid file returns
                // silently, and neither the current template nor the stored folder changes.
                TemplateParser testTemplate = new TemplateParser(filename);
                if (!testTemplate.IsValid)
                    return;

                // Stores the folder for the next open dialog and saves the settings at once.
                Settings.Default.UserTemplatesFolder = Path.GetDirectoryName(filename);
                Settings.Default.Save();

                LoadTemplate(filename);
                DisplayTabContent();
            }
        }

        private void LoadTemplate(string path)
        {
            // Assigned first, because every case below reads its content through CurrentTemplate.
            CurrentTemplate = new TemplateParser(path);

            foreach (TabItem ti in Tabs.Items)
            {
                // Tab names are matched case-insensitively through ToLower, so "HtmlEditorTab"
                // matches "htmleditortab"; tabs with other names keep their content. Each new
                // editor routes its save requests to OnSaveEditor.
                switch (ti.Name.ToLower())
                {
                    case "layouteditortab":
                        string layoutContent = CurrentTemplate.GetLayout();
                        _layoutEditor = new LayoutEditor(layoutContent);
                        _layoutEditor.EditorSaveRequest += OnSaveEditor;
                        ti.Content = _layoutEditor;
                        break;

                    case "htmleditortab":
                        string htmlContent = CurrentTemplate.GetHtml();
                        _htmlEditor = new HtmlEditor(htmlContent);
                        _htmlEditor.EditorSaveRequest += OnSaveEditor;
                        ti.Content = _htmlEditor;
                        break;

                    case "styleseditortab":
                        string styleContent = CurrentTemplate.GetStyles();
                        _styleEditor = new StyleEditor(styleContent);
                        _styleEditor.EditorSaveRequest += OnSaveEditor;
                        ti.Content = _styleEditor;
                        break;

                    case "codeeditortab":
                        string codeContent = CurrentTemplate.GetCode();
                        _codeEditor = new CodeEditor(codeContent);
                        _codeEditor.EditorSaveRequest += OnSaveEditor;
                        ti.Content = _codeEditor;
                        break;

                    default:
                        break;
                }
            }
        }

        private bool SaveTemplate()
        {
            // Returns false when rights are missing, when no layout editor or template exists, or
            // when the layout fails validation; callers treat false as a signal to stop. Unlike
            // Save As, this path blocks an invalid layout even when it is blank.
            if (!AssetImporter.RequireTemplateAdministrator())
                return false;

            if (_layoutEditor == null)
                return false;

            if (_currentTemplate == null)
                return false;

            if (!_layoutEditor.LayoutIsValid)
            {
                Tabs.SelectedIndex = 0;
                MessageBox.Show("Layout markup contains errors.  Markup must validate before saving.\n\nError: " + _layoutEditor.ValidationErrorMessage, "Validation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                return false;
            }

            // Passes no file name, where Save As passes the path chosen in its dialog; the change
            // flags are cleared afterwards in the same way.
            CurrentTemplate.SaveAll(_layoutEditor.GetContent(), _htmlEditor.GetContent(), _styleEditor.GetContent(), _codeEditor.GetContent(), null);
            _layoutEditor.HasChanges = false;
            _htmlEditor.HasChanges = false;
            _styleEditor.HasChanges = false;
            _codeEditor.HasChanges = false;
            _titleHasChanged = false;
            if (TemplateChanged != null)
                TemplateChanged(this, new TemplateChangedEventArgs(_currentTemplate.GetTitle(), _layoutEditor.LayoutString, _currentTemplate.Path));
            return true;
        }

        private void DisplayTabContent()
        {
            // Returns early when no template is loaded or when the selected item is not a TabItem.
            if (_currentTemplate == null)
                return;
            var ti = Tabs.SelectedItem as TabItem;
            if (ti == null)
                return;
            switch (ti.Name.ToLower())
            {
                case "layouteditortab":
                    string markup = _currentTemplate.GetLayout();
                    break;

                default:
                    break;
            }
        }

        #endregion
    }
}
