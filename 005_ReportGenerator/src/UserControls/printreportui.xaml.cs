/*
 * Lets the user pick a saved report template (.irpt) from the reports folder and renders it into a
 * Word document, which is then opened through the shell. Choosing a report reads the file into
 * JSON through JsonToBinarySaver, deserializes it into ProjectData and publishes it to both
 * ProjectVariables and _currentProject, which the two render paths pass to ReportDocument. A radio
 * choice decides whether the whole active lesson or the current storyboard is processed. Each path
 * shows the progress bar, builds the document with the Open XML SDK, strips the final page break,
 * saves and launches the file. The print click handler catches the errors of each stage and shows
 * them in message boxes.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Microsoft.Win32;

namespace ReportGenerator.UserControls
{
    /// <summary>
    /// Interaction logic for PrintReportUI.xaml
    /// </summary>
    public partial class PrintReportUI : UserControl, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Set only by a successful load in OnPrintClick and read by both render paths.
        /// </summary>
        ProjectData _currentProject;

        private ObservableCollection<ReportData> _reportFiles = new ObservableCollection<ReportData>();

        /// <summary>
        /// The setter replaces the collection and notifies; AddReports instead refills the existing
        /// collection, so bound lists update in place.
        /// </summary>
        public ObservableCollection<ReportData> ReportFiles
        {
            get { return _reportFiles; }
            set 
            { 
                _reportFiles = value; 
                NotifyPropertyChanged("ReportFiles"); 
            }
        }

        JsonToBinarySaver _jsonToBinarySaver = new JsonToBinarySaver();

        #region Construction
        public PrintReportUI()
        {
            InitializeComponent();
            this.DataContext = this;
        }
        #endregion

        #region INotifyPropertyChanged Implementation
        protected void NotifyPropertyChanged(String info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #endregion

        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            AddReports();
        }

        internal void AddReports()
        {
            // When no reports folder is configured, the list is left as it was.
            if (string.IsNullOrEmpty(ProjectVariables.ReportsFolder)) return;

            // Only top-level .irpt files are listed; files in subfolders are ignored.
            string[] files = Directory.GetFiles(ProjectVariables.ReportsFolder, "*.irpt",
                                         SearchOption.TopDirectoryOnly);

            // Clearing before refilling keeps repeated loads from duplicating entries.
            _reportFiles.Clear();

            foreach (string file in files)
            {

                ReportFiles.Add(new ReportData()
                {
                    ReportName = Path.GetFileNameWithoutExtension(file),
                    Filename = file
                });
            }

            // The ObservableCollection already reports each Add; this raises a change for the
            // property itself as well.
            NotifyPropertyChanged("ReportFiles");
        }

        private void OnPrintClick(object sender, RoutedEventArgs e)
        {
            // The click does nothing unless a ReportData item is selected.
            if (_reportListBox.SelectedItem == null) return;
            if ((_reportListBox.SelectedItem is ReportData) == false) return;

            try
            {
                var reportData = _reportListBox.SelectedItem as ReportData;
                var json = _jsonToBinarySaver.LoadFromIrpt(reportData.Filename);
                // EnsureReportTypes is applied to the raw JSON before deserialization.
                // TypeNameHandling.Auto lets type names embedded in the JSON pick the concrete
                // types of polymorphic members, and DefaultValueHandling.Ignore skips assigning
                // members whose JSON value equals the default.
                MainWindow.EnsureReportTypes(json);
                ProjectData data = JsonConvert.DeserializeObject<ProjectData>(json, new JsonSerializerSettings
                {
                    TypeNameHandling = TypeNameHandling.Auto,
                    DefaultValueHandling = DefaultValueHandling.Ignore
                });
                // The data is published globally before printing, so other code reading
                // ProjectVariables sees the report being printed.
                ProjectVariables.ProjectData = data;
                this._currentProject = data;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Failed to load Report.\n\n " + ex.Message, "Load Report Failed", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            var reportName = (_reportListBox.SelectedItem as ReportData)?.ReportName ?? "Report";
            // An empty result means the host window or the preview path could not be obtained, and
            // printing stops here.
            string tempPath = GetReportOutputPath(reportName);
            if (string.IsNullOrEmpty(tempPath))
            {
                MessageBox.Show("Could not create a temporary file for the report.", "Print Report", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            try
            {
                // The "all" storyboard range renders the entire lesson; any other choice renders
                // only the current storyboard.
                if (_storyboardRange_all.IsChecked == true)
                {
                    PrintLCurrentLesson(tempPath);
                }
                else
                {
                    PrintCurrentStoryboard(tempPath);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Connection Failure", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Builds a file-name-safe version of the report name, then asks MainWindow for the preview
        /// path; any failure yields an empty string, which the caller treats as "no path".
        /// </summary>
        private string GetReportOutputPath(string reportName)
        {
            try
            {
                var mainWindow = Window.GetWindow(this) as MainWindow;
                // Window.GetWindow finds the containing window; if it is not a MainWindow, an
                // empty path is returned.
                if (mainWindow == null) return string.Empty;

                var safeName = new System.Text.StringBuilder(reportName.Length);
                var invalidChars = System.IO.Path.GetInvalidFileNameChars();
                foreach (var ch in reportName)
                {
                    // Each character that is invalid in file names becomes '_'; for example,
                    // "Q1/Q2:Draft" becomes "Q1_Q2_Draft" on Windows, where both '/' and ':' are
                    // invalid.
                    safeName.Append(Array.IndexOf(invalidChars, ch) >= 0 ? '_' : ch);
                }
                // Keeps an empty report name from producing an empty file name.
                if (safeName.Length == 0) safeName.Append("Report");

                return mainWindow.GetPreviewFilePath(safeName.ToString());
            }
            catch
            {
                return string.Empty;
            }
        }

        /// <summary>
        /// Synchronously runs an empty action at ApplicationIdle priority, so the dispatcher first
        /// processes queued work of higher priority, including rendering, before returning.
        /// </summary>
        private void DoEvents()
        {
            this.Dispatcher.Invoke(DispatcherPriority.ApplicationIdle, (Action)(() =>
            {
            }));
        }

        private void PrintCurrentStoryboard(string path = "")
        {
            ProgressBar.Visibility = Visibility.Visible;
            // Lets the progress bar render before the synchronous document build blocks the UI
            // thread.
            DoEvents();

            try
            {
                _printCurrentStoryboard(path);
                return;
            }
            catch (Exception ex)
            {
                string innerMessage = ex.InnerException?.Message ?? string.Empty;
                // Appends a hint when the inner error begins with the text Windows gives for a
                // file locked by another process, which usually means an earlier preview of this
                // file is still open.
                string fileOpenedMessage = innerMessage.ToLower().StartsWith("the process cannot access the file") ? "This document may be open." : string.Empty;
                MessageBox.Show(ex.Message + " " + innerMessage + " " + fileOpenedMessage);
            }
            finally
            {
                // This also runs after success, because the return inside the try block does not
                // skip finally.
                ProgressBar.Visibility = Visibility.Hidden;
            }
        }

        private void _printCurrentStoryboard(string savePath = "")
        {
            try
            { 
                // The using block must close the package before the file is launched below;
                // otherwise the file would still be held open.
                using (WordprocessingDocument wordPackage = WordprocessingDocument.Create(savePath, WordprocessingDocumentType.Document))
                {
                    MainDocumentPart mainPart = wordPackage.AddMainDocumentPart();

                    // The active lesson is refreshed first and then checked; with no core info or
                    // no lesson, the build stops with an explanatory exception.
                    ConnectionInformation.RefreshActiveLesson();

                    if(ConnectionInformation.CoreInfo == null || ConnectionInformation.CoreInfo.ActiveLesson == null)
                        throw new Exception("Report Generator has lost connection to the active lesson or no lesson exist.  If an active lesson exists, this lost connection could be a result of a long inactive period.  Please save and restart the Report Generator.");
                    // Because ActiveLesson was checked above, the "" fallback applies only when
                    // MediaPath itself is null.
                    ReportDocument.ProcessStoryboard(_currentProject, wordPackage, ConnectionInformation.CoreInfo.ActiveLesson?.MediaPath ?? "");

                    /* remove last break */
                    List<Break> breaks = wordPackage.MainDocumentPart.Document.Body.Descendants<Break>().Where(b => b.Type != null && b.Type.Value == BreakValues.Page).ToList();

                    // Only the last page break is removed, so the document does not end on an
                    // empty page while earlier breaks still separate sections.
                    if (breaks.Any())
                    {
                        breaks.Last().Remove();
                        wordPackage.MainDocumentPart.Document.Save();
                    }

                    wordPackage.Save();
                }

                // UseShellExecute opens the file with whatever application is registered for its
                // type; the returned process handle, if any, is disposed at once.
                System.Diagnostics.Process.Start(new ProcessStartInfo(savePath) { UseShellExecute = true })?.Dispose();
            }
            catch (Exception ex)
            {
                // Wrapping keeps the original exception as InnerException, which the caller reads
                // for its locked-file hint.
                throw new Exception("Error loading preview document.", ex);
            }
        }

        /// <summary>
        /// Same flow as PrintCurrentStoryboard, but the whole lesson is rendered.
        /// </summary>
        private void PrintLCurrentLesson(string path = "")
        {
            ProgressBar.Visibility = Visibility.Visible;
            DoEvents();

            try
            {
                _printLCurrentLesson(path);
                return;
            }
            catch (Exception ex)
            {
                string innerMessage = ex.InnerException?.Message ?? string.Empty;
                string fileOpenedMessage = innerMessage.ToLower().StartsWith("the process cannot access the file") ? "This document may be open."  : string.Empty ;
                MessageBox.Show(ex.Message + " " + innerMessage + " " + fileOpenedMessage);
            }
            finally
            {
                ProgressBar.Visibility = Visibility.Hidden;
            }
        }

        private void _printLCurrentLesson(string savePath = "")
        {
            try
            {
                using (WordprocessingDocument wordPackage = WordprocessingDocument.Create(savePath, WordprocessingDocumentType.Document))
                {
                    MainDocumentPart mainPart = wordPackage.AddMainDocumentPart();

                    ConnectionInformation.RefreshActiveLesson();

                    if(ConnectionInformation.CoreInfo == null || ConnectionInformation.CoreInfo.ActiveLesson == null)
                        throw new Exception("Report Generator has lost connection to the active lesson or no lesson exist.  If an active lesson exists, this lost connection could be a result of a long inactive period.  Please save and restart the Report Generator.");
                    // The only difference from the storyboard build: ReportDocument.ProcessLesson
                    // fills the document.
                    ReportDocument.ProcessLesson(_currentProject, wordPackage, ConnectionInformation.CoreInfo.ActiveLesson?.MediaPath ?? "");

                    /* remove last break */
                    List<Break> breaks = wordPackage.MainDocumentPart.Document.Body.Descendants<Break>().Where(b => b.Type != null && b.Type.Value == BreakValues.Page).ToList();

                    if (breaks.Any())
                    {
                        breaks.Last().Remove();
                        wordPackage.MainDocumentPart.Document.Save();
                    }

                    wordPackage.Save();
                }

                System.Diagnostics.Process.Start(new ProcessStartInfo(savePath) { UseShellExecute = true })?.Dispose();
            }
            catch (Exception ex)
            {
                throw new Exception("Error loading preview document.", ex);
            }
        }
    }

    /// <summary>
    /// One row of the report list. ReportName is the file name without its extension, for display,
    /// and Filename is the full path returned by Directory.GetFiles.
    /// </summary>
    public class ReportData
    {
        public string ReportName { get; set; }
        public string Filename { get; set; }
    }
}
