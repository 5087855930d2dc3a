/*
 * Runs the final page of the export wizard, which shows the path and map selection from
 * ExportSettings and performs the export when Export is clicked. The export validates the file
 * name and clones the lesson. It then limits the clone to the selected maps, optionally calculates
 * a classification, optimizes the clone, formats it as XML and writes the file. Each step appends
 * a line to CurrentExportAction. ExportStatus carries a status text that
 * ExportStatusToBrushConverter turns into a colour by string comparison. After a successful write
 * the folder is saved as LastLessonExportPath, which ExportLessonWizard1 uses for its next default
 * path.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.IO;
using System.Text;
using System.Collections.ObjectModel;
using System.Xml;
using Impression.Persistence;
using System.Windows.Data;
using System.Windows.Media;
using System.Globalization;
using cytaRio;


namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ExportLessonWizard2.xaml
    /// </summary>
    public partial class ExportLessonWizard2 : Page, INotifyPropertyChanged
    {
        private ExportSettings _exportSettings;
        private string _exportStatus = "";
        private string _exportPath = "";
        /// <summary>
        /// Entries are only appended, never cleared, so a second export adds its steps after those
        /// of the first.
        /// </summary>
        private ObservableCollection<string> _currentExportAction = new ObservableCollection<string>();
        private bool _isComplete;
        /// <summary>
        /// STATUS_COMPLETE and STATUS_FAILED must match the literal strings in
        /// ExportStatusToBrushConverter.Convert, or the status loses its colour.
        /// </summary>
        protected readonly string STATUS_READY = "Ready to export.";
        protected readonly string STATUS_COMPLETE = "Export complete.";
        protected readonly string STATUS_FAILED = "Export failed.";

        public ExportLessonWizard2(ExportSettings exportSettings)
        {
            InitializeComponent();
            DataContext = this;
            _exportSettings = exportSettings;

            //save the path
            ExportPath = exportSettings.ExportPath;
            // Sets the initial status text, which the converter shows in black.
            ExportStatus = STATUS_READY;
        }

        #region Public Properties

				/// <summary>
				/// Reads through to the shared settings on each access.
				/// </summary>
				public Lesson Lesson { get { return _exportSettings.Lesson; } }
        public string ExportPath
        {
            get { return _exportPath; }
            set
            {
                _exportPath = value;
                NotifyPropertyChanged("ExportPath");
            }
        }

        public string ExportStatus
        {
            get { return _exportStatus; }
            set
            {
                _exportStatus = value;
                NotifyPropertyChanged("ExportStatus");
            }
        }

        public ObservableCollection<string> CurrentExportAction
        {
            get { return _currentExportAction; }
            set
            {
                _currentExportAction = value;
                NotifyPropertyChanged("CurrentExportAction");
            }
        }

        /// <summary>
        /// When a selection exists, the Length of every selected map is summed. For example,
        /// lengths 2 and 4 give " ( 6 storyboards selected )". Without a selection the text is "(
        /// All storyboards )".
        /// </summary>
        public string SelectedMapLength
        {
            get
            {
                if (_exportSettings.SelectedMaps != null)
                {
                    int total = 0;
                    foreach (var m in (_exportSettings.SelectedMaps ?? _exportSettings.Lesson.Maps))
                    {
                        total += m.Length;
                    }
                    return " ( " + total + " storyboards selected )";
                }
                else
                    return "( All storyboards )";
            }
        }

        /// <summary>
        /// Set to true once an export attempt ends with success or with a caught exception. It is
        /// not set when the file name cannot be sanitized.
        /// </summary>
        public bool IsComplete
        {
            get { return _isComplete; }
            set
            {
                _isComplete = value;
                NotifyPropertyChanged("IsComplete");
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

        private void OnBackClick(object sender, RoutedEventArgs e)
        {

            if (this.NavigationService.CanGoBack)
                this.NavigationService.GoBack();
        }

        private void OnExportClick(object sender, RoutedEventArgs e)
        {
            ExportLesson();
        }

        private void OnCloseClick(object sender, RoutedEventArgs e)
        {
            Window.GetWindow(this).Close();
        }

        #endregion

        #region Helper Methods
        /// <summary>
        /// Runs synchronously inside the Export click handler. Errors from any step, not only the
        /// file write, end in one of the catch blocks below.
        /// </summary>
        private void ExportLesson()
        {
            CurrentExportAction.Add("Validating filename");

            try
            {
                // Only the last path segment is checked, because the folder part legitimately
                // contains characters such as '\' and ':' that are invalid in file names. For
                // example, "C:\out\a?b.xml" is checked as "a?b.xml" and rewritten to
                // "C:\out\a_b.xml".
                string just_the_filename = GetFileNameStrict(_exportPath);
                char[] invalidFileChars = System.IO.Path.GetInvalidFileNameChars();

                if (just_the_filename.IndexOfAny(invalidFileChars) >= 0)
                {
                    string safe_file_name = MakeSafeFileName(just_the_filename);

                    string directory = Path.GetDirectoryName(_exportPath);
                    // A path without a folder keeps only the sanitized name, so File.WriteAllText
                    // resolves it against the current directory.
                    if (string.IsNullOrEmpty(directory))
                    {
                        _exportPath = safe_file_name;
                    }
                    else
                    {
                        _exportPath = Path.Combine(directory, safe_file_name);
                    }

                    // The name is checked again after sanitizing. If it still fails, a message is
                    // shown and the method returns without changing ExportStatus or IsComplete.
                    just_the_filename = GetFileNameStrict(_exportPath);
                    if (just_the_filename.IndexOfAny(invalidFileChars) >= 0)
                    {
                        MessageBox.Show("The filename could not be converted to a valid Windows filename.",
                            "Invalid Filename",
                            MessageBoxButton.OK,
                            MessageBoxImage.Error);
                        return;
                    }
                }

                // Clone the lesson
                Lesson save_lesson = (Lesson)_exportSettings.Lesson.Clone();
                // The map list is replaced on the clone only. A null selection leaves all of the
                // clone's maps in place.
                if (_exportSettings.SelectedMaps != null)
                {
                    save_lesson.Maps = _exportSettings.SelectedMaps;
                }

                // Classification runs only when the project setting SupportsClassification is
                // true; a missing setting counts as false.
                if (ProjectProperties.Classification.GetBoolean("SupportsClassification", false))
                {
                    CurrentExportAction.Add("Calculating lesson classification");
                    string newClassification = ClassificationCalculator.CalculateClassification(save_lesson, ProjectProperties.GetCollection());
                    save_lesson.Classification = newClassification;
                }

                // optimize the lesson
                CurrentExportAction.Add("Optimizing lesson");
                // A missing setting yields -1, which is passed through unchanged as the flags
                // value. The same applies to LessonXMLOutputFlags below.
                int optimize_flags = ProjectProperties.Export.GetInt("LessonOptimizeFlags", -1);
                Optimizer.OptimizeLesson(save_lesson, (LessonOptimizeFlags)optimize_flags, ProjectProperties.GetCollection());

                // output the xml of the lesson
                CurrentExportAction.Add("Formatting XML");
                int xml_flags = ProjectProperties.Export.GetInt("LessonXMLOutputFlags", -1);
                System.Xml.XmlDocument save_xml = XmlFormatter.GetFormattedXml(save_lesson,
                    (XMLOutputFlags)xml_flags);

                // Save
                CurrentExportAction.Add("Saving XML");
                // WriteAllText creates the file or overwrites an existing one.
                File.WriteAllText(_exportPath, save_xml.OuterXml);

            }
            catch (IOException ioex) when (ioex.HResult == unchecked ((int) 0x800704C8))
            {
                // ERROR_USER_MAPPED_FILE (0x800704C8) — the file is held open by another process.
                MessageBox.Show(
                    "The file could not be saved because another application is still using it.\n\n" +
                    "This often happens when an editor or previewer has the file open (even in the background). " +
                    "Close any app viewing the file and try again.\n\n" +
                    $"File:\n{_exportPath}",
                    "File In Use",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);

                // Every failure branch marks the status failed and completes the page without
                // storing the export folder.
                ExportStatus = STATUS_FAILED;
                IsComplete = true;
                return;
            }
            catch (IOException ioex) when (ioex.HResult == unchecked ((int) 0x80070020))
            {
                // ERROR_SHARING_VIOLATION (0x80070020) — file is locked by another process.
                MessageBox.Show(
                    "The file is currently in use and cannot be written.\n\n" +
                    "Close any application using this file and retry.\n\n" +
                    $"File:\n{_exportPath}",
                    "Sharing Violation",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);

                ExportStatus = STATUS_FAILED;
                IsComplete = true;
                return;
            }
            catch (Exception ex)
            {
                // Generic fallback for all other errors
                MessageBox.Show(
                    "An unexpected error occurred while saving the file:\n\n" + ex.Message,
                    "File Write Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);

                // This catch also receives exceptions from classification, optimization and XML
                // formatting, so its text can describe errors that are not about saving.
                ExportStatus = STATUS_FAILED;
                IsComplete = true;
                return;
            }

            // Reached only when the try block finished without an exception.
            ExportStatus = STATUS_COMPLETE;

            // Remember the folder where the lesson was exported.
            string exportedFilePath = _exportPath ?? string.Empty;
            // Only the folder is stored, not the file path. ExportLessonWizard1 would also reduce
            // a stored ".xml" path to its folder.
            string exportedFolder = string.Empty;
            if (!string.IsNullOrWhiteSpace(exportedFilePath))
                exportedFolder = Path.GetDirectoryName(exportedFilePath) ?? string.Empty;

            // Save persists the user setting so the next wizard run can start in the same folder.
            Properties.Settings.Default.LastLessonExportPath = exportedFolder;
            Properties.Settings.Default.Save();

            IsComplete = true;
        }

        /// <summary>
        /// Returns just the filename portion of a path.
        /// If no folder is present, the file name is returned.
        /// </summary>
        private static string GetFileNameStrict(string path)
        {
            // An empty path is returned as it is, so the invalid-character check passes and the
            // write then fails into the generic catch. Both '\' and '/' count as separators, so
            // "out/a.xml" gives "a.xml".
            if (string.IsNullOrEmpty(path))
                return path;

            var sep = path.LastIndexOfAny(new[] { '\\', '/' });
            // A trailing separator leaves no file name, so an empty string is returned.
            if (sep >= 0)
                return path.Substring(sep + 1);

            return path;
        }

        /// <summary>
        /// Replaces every character that is illegal in Windows file names with an underscore.
        /// </summary>
        private static string MakeSafeFileName(string name)
        {
            // The length is preserved. A null name would throw at name.Length, but the only caller
            // passes a string it has already searched.
            char[] invalid = System.IO.Path.GetInvalidFileNameChars();
            StringBuilder sb = new StringBuilder(name.Length);
            foreach (char c in name)
                sb.Append(Array.IndexOf(invalid, c) >= 0 ? '_' : c);
            return sb.ToString();
        }
        #endregion
    }

    /// <summary>
    /// Converts the export status text into a foreground brush.
    /// </summary>
    public class ExportStatusToBrushConverter : IValueConverter
    {
        /// <summary>
        /// Any value that is not one of the two status strings, including a non-string, is drawn in
        /// black.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string status = value as string;
            if (status == "Export complete.")
                return Brushes.LimeGreen;
            else if (status == "Export failed.")
                return Brushes.Red;
            else
                return Brushes.Black;
        }

        /// <summary>
        /// Only one-way conversion is supported, so bindings must not write back through this
        /// converter.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }
    }
}
