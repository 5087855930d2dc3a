/*
 * Shows a WPF dialog that lists .template files from a system folder and a project folder and lets
 * the user pick one from either list or browse for one. The chosen file's title and path are
 * returned through TemplateFile, with DialogResult set to true. When the dialog is built, both
 * lists are filled by scanning the folders and pulling a title from each file's raw text with a
 * regex. Picking an item parses the file with TemplateParser and sets TemplateFile, which raises
 * PropertyChanged so bindings refresh. OpenTemplate closes the dialog only once TemplateFile holds
 * a path.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using ImpressionScribe;
using Microsoft.Win32;

/// <summary>
/// Summary: A window that allows templates to be selected out of a control hpanel
/// </summary>

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for TemplateSelector.xaml
    /// </summary>
    public partial class TemplateSelector : Window, System.ComponentModel.INotifyPropertyChanged
    {
        /// <summary>
        /// Keeps the last template that parsed as valid; a later selection that fails to parse
        /// leaves it unchanged.
        /// </summary>
        protected TemplateFileDescription _templateFile;
        protected TemplateParser templateParser;

        /// <summary>
        /// DataContext is set to this window so the XAML can bind to the two lists and to
        /// TemplateFile; the lists are filled after InitializeComponent.
        /// </summary>
        public TemplateSelector(Window owner)
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = owner;
            InitializeComponent();
            DataContext = this;
            CreateTemplateLists();
        }

        /// <summary>
        /// Same as the other constructor, but the application's main window becomes the owner.
        /// </summary>
        public TemplateSelector()
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;
            InitializeComponent();
            DataContext = this;
            CreateTemplateLists();
        }

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            { PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(info)); }
        }

        protected ObservableCollection<TemplateListItem> _localTemplateList = new ObservableCollection<TemplateListItem>();
        protected ObservableCollection<TemplateListItem> _projectTemplateList = new ObservableCollection<TemplateListItem>();
        protected string _customPath = "";

        public ObservableCollection<TemplateListItem> LocalTemplateListItems
        {
            get { return _localTemplateList; }
            set { _localTemplateList = value; }
        }

        public ObservableCollection<TemplateListItem> ProjectTemplateListItems
        {
            get { return _projectTemplateList; }
            set { _projectTemplateList = value; }
        }

        public TemplateFileDescription TemplateFile
        {
            get { return _templateFile; }
            set
            {
                _templateFile = value;
                NotifyPropertyChanged("TemplateFile");
            }
        }

        #region Event Handlers

        /// <summary>
        /// Parses the selected template without closing the dialog; it returns early when this list
        /// has nothing selected, as after LoadTemplate or browsing clears it.
        /// </summary>
        private void OnTemplateSelect(Object sender, RoutedEventArgs e)
        {
            var lb = sender as ListBox;
            if (lb.SelectedItem == null) return;
            LoadTemplate(lb);
        }

        /// <summary>
        /// Closes the dialog only when the selected file parsed as valid, so an invalid template
        /// keeps the dialog open.
        /// </summary>
        private void OnTemplateSelectAndLoad(Object sender, RoutedEventArgs e)
        {
            var lb = sender as ListBox;
            if (lb.SelectedItem == null) return;
            if (LoadTemplate(lb))
                OpenTemplate();
        }

        private void OnOpenTemplate(Object sender, RoutedEventArgs e)
        {
            OpenTemplate();
        }

        /// <summary>
        /// TemplateFile changes only when the picked file parses as valid, but both list selections
        /// are cleared whenever a file is picked.
        /// </summary>
        private void OnBrowseForTemplate(Object sender, RoutedEventArgs e)
        {
            var dlg = new OpenFileDialog();
            dlg.DefaultExt = ".template";
            dlg.Filter = "Template Files (*.template)|*.template";
            // Show open file dialog box
            var result = dlg.ShowDialog();
            // Process open file dialog box results
            if (result == true)
            {
                // Open document
                string filename = dlg.FileName;
                templateParser = new TemplateParser(filename); // parse to define the title
                if (templateParser.IsValid)
                {
                    TemplateFile = new TemplateFileDescription(templateParser.GetTitle(), filename);
                }
                // clear other selections
                ProjectTemplateList.SelectedItem = null;
                UserTemplateList.SelectedItem = null;
            }
        }

        #endregion Event Handlers

        /// <summary>
        /// Picks the base folder from the list that raised the event and joins it with the item's
        /// bare file name. For example, "report.template" chosen in UserTemplateList becomes
        /// SYSTEM_TEMPLATE_FOLDER\report.template. If lb is neither list, the folder stays empty
        /// and the name is used as a relative path.
        /// </summary>
        private bool LoadTemplate(ListBox lb)
        {
            string testPath = "";
            if (lb == UserTemplateList)
            {
                if (UserTemplateList.SelectedItem != null)
                    ProjectTemplateList.SelectedItem = null;
                testPath = SystemDefaults.SYSTEM_TEMPLATE_FOLDER;
            }
            else if (lb == ProjectTemplateList)
            {
                if (ProjectTemplateList.SelectedItem != null)
                    UserTemplateList.SelectedItem = null;
                testPath = ProjectProperties.TemplatesFolder;
            }
            var tli = lb.SelectedItem as TemplateListItem;
            string filename = Path.Combine(testPath, tli.Filename);
            templateParser = new TemplateParser(filename); // parse to define the title
            if (templateParser.IsValid)
            {
                TemplateFile = new TemplateFileDescription(templateParser.GetTitle(), filename);
            }
            else
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Setting DialogResult closes a window shown with ShowDialog; WPF throws
        /// InvalidOperationException otherwise, which is caught and shown here before Close still
        /// runs.
        /// </summary>
        private void OpenTemplate()
        {
            if (TemplateFile == null || string.IsNullOrEmpty(TemplateFile.Path))
            {
                MessageBox.Show("Invalid Template path.");
                return;
            }
            try
            {
                DialogResult = true;
            }
            catch (Exception x)
            {
                MessageBox.Show(x.Message, " Error");
            }
            Close();
        }

        private void CreateTemplateLists()
        {
            // create local list
            CreateLocalTemplateList();
            // create project list (if there is one)
            CreateProjectTemplateList();
        }

        /// <summary>
        /// Scans only the top level of the folder and does nothing if it is missing; the displayed
        /// title comes from GetTitle's regex, not from TemplateParser.
        /// </summary>
        private void CreateLocalTemplateList()
        {
            var info = new DirectoryInfo(SystemDefaults.SYSTEM_TEMPLATE_FOLDER);
            if (!info.Exists) return;
            foreach (var f in info.GetFiles("*.template"))
            {
                string file = File.ReadAllText(f.FullName);
                LocalTemplateListItems.Add(new TemplateListItem(f.Name, GetTitle(file)));
            }
        }

        /// <summary>
        /// Mirrors CreateLocalTemplateList for ProjectProperties.TemplatesFolder, which
        /// LoadTemplate also uses to rebuild full paths.
        /// </summary>
        private void CreateProjectTemplateList()
        {
            var info = new DirectoryInfo(ProjectProperties.TemplatesFolder);
            if (!info.Exists) return;
            foreach (var f in info.GetFiles("*.template"))
            {
                string file = File.ReadAllText(f.FullName);
                ProjectTemplateListItems.Add(new TemplateListItem(f.Name, GetTitle(file)));
            }
        }

        private string GetTitle(string file)
        {
            // Takes the first title element on a single line, with the lazy group and the \s* runs
            // trimming its spaces. For example, "<title>  Chest View </title>" gives "Chest View";
            // a title broken across lines does not match, since . skips newlines.
            Match m = Regex.Match(file, "<title>\\s*(.+?)\\s*</title>");

            if (m.Success)
            {
                return m.Groups[1].Value;
            }
            return "No Title";
        }
    }

    /// <summary>
    /// Filename holds only the file name (FileInfo.Name), not a path; LoadTemplate joins it to the
    /// folder of the list it came from.
    /// </summary>
    public class TemplateListItem
    {
        public TemplateListItem(string filename, string title)
        {
            Filename = filename;
            Title = title;
        }

        public string Filename { get; set; }

        public string Title { get; set; }
    }

    /// <summary>
    /// Name holds the title from TemplateParser and Path the full file path that OpenTemplate
    /// checks before closing.
    /// </summary>
    public class TemplateFileDescription
    {
        public TemplateFileDescription(string name, string path)
        {
            Name = name;
            Path = path;
        }

        public string Name { get; set; }

        public string Path { get; set; }
    }
}
