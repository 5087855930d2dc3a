/*
 * Runs the first page of the lesson export wizard, which works on the ExportSettings object shared
 * with ExportLessonWizard2. The constructor proposes a default target path. It uses the last
 * remembered export folder, or else the detokenized project root, and adds a sanitized lesson
 * title with an ".xml" extension. The map selector can narrow the storyboards to export. Next
 * copies the path and the map selection into the shared settings and then opens the second page.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.IO;
using System.Text;
using System.Linq;
using Impression.Persistence;
using Impression.Components;
using System.ComponentModel;

namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ExportLessonWizard1.xaml
    /// </summary>
    public partial class ExportLessonWizard1 : Page, INotifyPropertyChanged
    {
        private string _exportPath;
        private Lesson _lesson;
        /// <summary>
        /// Stays null until the map selector has been shown. The next page treats null as "export
        /// every map".
        /// </summary>
        private LessonMapCollection _selectedMaps;
        /// <summary>
        /// A value of -1 means no selection has been made yet, and LessonTotals then shows "( All
        /// selected )".
        /// </summary>
        private int _numberOfSelectedStoryboards = -1;
        private ExportSettings _exportSettings;

        public ExportLessonWizard1(ExportSettings exportSettings)
        {
            InitializeComponent();
            DataContext = this;
            _exportSettings = exportSettings;
            _lesson = exportSettings.Lesson;
            // This must run after _exportSettings is assigned, because GetDefaultExportPath reads
            // the lesson and the database from it.
            ExportPath = GetDefaultExportPath();
        }

        #region Public Properties

        /// <summary>
        /// The total always covers every map of the lesson, not only the selected ones. For
        /// example, maps of length 3 and 5 give "8 storyboards ( All selected )", or "8 storyboards
        /// ( 2 selected )" after choosing 2 in the selector.
        /// </summary>
        public string LessonTotals
        {
            get
            {
                if (_lesson == null)
                    return "";
                  
                string text = "";
                int total=0;
                foreach (var m in _lesson.Maps)
                {
                    total += m.Length;
                }
                text = string.Format("{0} storyboards", total);
                if (_numberOfSelectedStoryboards >= 0)
                    text += string.Format(" ( {0} selected )", _numberOfSelectedStoryboards);
                else
                    text += " ( All selected )";

                
                return text;
            }
        }

        public string ExportPath
        {
            get { return _exportPath; }
            set
            {
                _exportPath = value;
                NotifyPropertyChanged("ExportPath");
                NotifyPropertyChanged("CanExport");
            }
        }
        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #endregion

        #region Event Handlers

        /// <summary>
        /// Handles the Click event of the OnSelectLessonMapClick control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        private void OnSelectLessonMapClick(object sender, RoutedEventArgs e)
        {
            // The current selection is passed in so the dialog opens with it. The dialog's result
            // is not checked, so its SelectedMaps and count are always taken back.
            LessonMapSelector lms = new LessonMapSelector(Window.GetWindow(this), _lesson, _selectedMaps);
            lms.ShowDialog();
            _selectedMaps = lms.SelectedMaps;
            _numberOfSelectedStoryboards = lms.SelectedStoryboardCount;
            NotifyPropertyChanged("LessonTotals");
        }
        
        /// <summary>
        /// Handles the Click event of the OnBackClick control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            if (this.NavigationService.CanGoBack)
                this.NavigationService.GoBack();
        }
        /// <summary>
        /// Handles the Click event of the Next control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="System.Windows.RoutedEventArgs"/> instance containing the event data.</param>
        private void OnNextClick(object sender, RoutedEventArgs e)
        {
            // ExportLessonWizard2 reads both values from the settings in its constructor, so they
            // must be written before navigating.
            _exportSettings.ExportPath = _exportPath;
            _exportSettings.SelectedMaps = _selectedMaps;
            this.NavigationService.Navigate(new ExportLessonWizard2(_exportSettings));
        }
        #endregion

        #region Helper Methods

        /// <summary>
        /// A stored folder takes priority over the project root. For example, a stored
        /// "C:\Exports\Old.xml" normalizes to "C:\Exports", and the title "Intro: Part 1" becomes
        /// "Intro_ Part 1.xml", giving "C:\Exports\Intro_ Part 1.xml".
        /// </summary>
        private string GetDefaultExportPath()
        {
            string projectRoot = string.Empty;
            string lessonFileName = BuildSafeLessonFileName(_exportSettings?.Lesson);

            string storedPath = NormalizeStoredLessonExportFolderPath(Properties.Settings.Default.LastLessonExportPath);
            if (string.IsNullOrEmpty(storedPath) || string.IsNullOrWhiteSpace(storedPath))
            {
                //get the root
                PersistedPropertiesCollection general = ProjectProperties.General;
                Detokenizer dt = new Detokenizer(_exportSettings.Database);
                // The "ProjectRoot" setting may contain tokens, which the Detokenizer resolves
                // against the export database.
                projectRoot = dt.DetokenizePath(general.GetString("ProjectRoot", ""));

                projectRoot = Path.Combine(projectRoot, lessonFileName);
            }
            else
            {
						projectRoot = Path.Combine(storedPath, lessonFileName);
            }

            return projectRoot;
        }

        /// <summary>
        /// A null lesson, or a title that is blank after sanitizing, falls back to "Lesson.xml".
        /// Trim runs after the character replacement.
        /// </summary>
        private static string BuildSafeLessonFileName(Lesson lesson)
        {
            string title = lesson?.Title ?? string.Empty;
            string safeName = MakeSafeFileName(title).Trim();
            if (string.IsNullOrWhiteSpace(safeName))
                safeName = "Lesson";

            return safeName + ".xml";
        }

        /// <summary>
        /// An existing directory is returned unchanged. A path ending in ".xml", or with any
        /// extension in its last segment, is treated as a file and reduced to its folder, so
        /// "D:\out\lesson.txt" gives "D:\out". Any other path, such as a folder that does not
        /// exist, is returned trimmed.
        /// </summary>
        private static string NormalizeStoredLessonExportFolderPath(string storedPath)
        {
            if (string.IsNullOrWhiteSpace(storedPath))
                return string.Empty;

            string normalized = storedPath.Trim();

            if (Directory.Exists(normalized))
                return normalized;

            if (string.Equals(Path.GetExtension(normalized), ".xml", StringComparison.OrdinalIgnoreCase))
                return Path.GetDirectoryName(normalized) ?? string.Empty;

            string fileName = Path.GetFileName(normalized);
            if (!string.IsNullOrWhiteSpace(fileName) && !string.IsNullOrWhiteSpace(Path.GetExtension(fileName)))
                return Path.GetDirectoryName(normalized) ?? string.Empty;

            return normalized;
        }

        /// <summary>
        /// Each invalid character is swapped one for one with an underscore, so the length is kept.
        /// A null name yields an empty string.
        /// </summary>
        private static string MakeSafeFileName(string name)
        {
            string input = name ?? string.Empty;
            char[] invalid = Path.GetInvalidFileNameChars();
            StringBuilder sb = new StringBuilder(input.Length);
            foreach (char c in input)
            {
                sb.Append(Array.IndexOf(invalid, c) >= 0 ? '_' : c);
            }
            return sb.ToString();
        }
        #endregion
    }
}
