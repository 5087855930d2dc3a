/*
 * Second page of the lesson packaging wizard. It runs the packager for one lesson into the chosen
 * folder, optionally as a zip, and shows a running log of packager events. Package first checks,
 * off the UI thread, whether a non-empty folder may be reused, then runs the packaging on a
 * BackgroundWorker. The packager's begin, progress and end events may arrive on other threads, so
 * each handler re-invokes itself on the dispatcher. Each one updates the log queue or error map
 * and raises a StatusLog change. IsNotPackaging gates the buttons: it is cleared while a run is
 * active and set again at the end of a run, after a declined overwrite, or after a setup failure.
 */
using Impression.DB;
using Impression.Persistence;
using cytaRio;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs.Pages
{
    public partial class PackageLessonWizard_2 : Page, INotifyPropertyChanged
    {
        private ContentDatabase _db;
        private Lesson _lesson;
        /// <summary>
        /// Read on the worker thread to choose the packaging options and the zip file name.
        /// </summary>
        private bool _zipPackage;
        private string _exportFolder = string.Empty;
        /// <summary>
        /// Target handed to the packager: the export folder itself, or, when zipping is checked, a
        /// subfolder named after the lesson.
        /// </summary>
        private string _exportPath = string.Empty;
        /// <summary>
        /// A single packager for the page's lifetime, so its event subscriptions persist and Cancel
        /// reaches the running job.
        /// </summary>
        private Packager _packager = new Packager();

        // Messages generated while packaging.
        private ConcurrentQueue<EventMessage> _statusLog = new ConcurrentQueue<EventMessage>();

        /// <summary>
        /// Error texts and missing-media warnings collected for the summary shown when packaging
        /// ends.
        /// </summary>
        private ConcurrentDictionary<int, string> _packagingErrors = new ConcurrentDictionary<int, string>();

        /// <summary>
        /// Bound flag, false while a packaging run is active so the buttons are disabled.
        /// </summary>
        private bool _isNotPackaging = true;

        public PackageLessonWizard_2(ContentDatabase db, Lesson lesson, string exportPath)
        {
            InitializeComponent();
            this.DataContext = this;
            ShowsNavigationUI = false;
            _db = db;
            this.Lesson = lesson;

            // Zipping starts off, so the export path starts as the folder itself.
            this.ExportFolder = this._exportPath = exportPath;

            //Subscribe to packaging events
            _packager.PackageBegin += OnPackageBegin;
            _packager.PackagerProgress += OnPackageProgress;
            _packager.PackageEnd += OnPackageEnd;
            _packager.PackagerZipProgress += OnPackageZipProgress;
        }

        public Lesson Lesson
        {
            get
            {
                return _lesson;
            }
            set
            {
                _lesson = value;
                this.NotifyPropertyChanged("Lesson");
            }
        }

        /// <summary>
        /// Copies the queue into a new list on each read, so every StatusLog notice hands bindings
        /// a fresh snapshot rather than the live queue.
        /// </summary>
        public List<EventMessage> StatusLog
        {
            get
            {
                List<EventMessage> messages = new List<EventMessage>();
                foreach (EventMessage msg in _statusLog)
                {
                    messages.Add(msg);
                }
                return messages;
            }
        }
        public string ExportFolder
        {
            get
            {
                return _exportFolder;
            }
            set
            {
                _exportFolder = value;
                this.NotifyPropertyChanged("ExportFolder");
            }
        }

        /// <summary>
        /// Raises no change notice. The checkbox handler moves only _exportPath, so this flag and
        /// the path must be kept in step for a zip to be built in the lesson subfolder.
        /// </summary>
        public bool ZipPackage
        {
            get { return _zipPackage; }
            set { _zipPackage = value; }
        }

        public bool IsNotPackaging
        {
            get
            {
                return _isNotPackaging;
            }
            set
            {
                _isNotPackaging = value;
                this.NotifyPropertyChanged("IsNotPackaging");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged = delegate { };
        protected void NotifyPropertyChanged(String info)
        {
            if (this.PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #region Event Handlers

        private void OnPageLoaded(object sender, RoutedEventArgs e)
        {
            ShowsNavigationUI = false;
        }
        private void OnZipPackageOptionChanged(object sender, RoutedEventArgs e)
        {
            // An indeterminate (null) check state counts as unchecked.
            bool zipit = (sender as CheckBox).IsChecked.GetValueOrDefault();

            if (zipit)
            {
                // Example: folder C:\Out and lesson title "Unit 1: Intro" give C:\Out\Unit 1_
                // Intro, because ':' is not allowed in file names.
                _exportPath = Path.Combine(_exportFolder, GetValidLessonName());
            }
            else
            {
                _exportPath = _exportFolder;
            }
        }
        private async void OnPackageClick(object sender, RoutedEventArgs e)
        {
            // A new queue drops the previous run's log, and the previous run's errors are cleared
            // so the end-of-run summary covers only this run.
            this._statusLog = new ConcurrentQueue<EventMessage>();   // Re-initialize our status log
            this._packagingErrors.Clear();

            this.IsNotPackaging = false;    // Disable UI

            // Created before the prompt so it can be disposed on either path, whether the user
            // declines or packaging starts.
            BackgroundWorker bg = new BackgroundWorker();
            // The owner window is looked up here on the UI thread, because the prompt is asked
            // from a pool thread.
            Window owner = Window.GetWindow(this);

            // The folder scan runs on a pool thread so the UI stays responsive. Any question is
            // marshalled back to the owner's dispatcher, and a No re-enables the UI and stops.
            if (!await Task.Run(() => ConfirmOverwriteFolder(this._exportFolder, owner)))
            {
                //Cancelled overwrite folder, EnablePackageButton
                this.IsNotPackaging = true;

                bg.Dispose();
                return;
            }

            bg.DoWork += OnPackageLesson;
            bg.RunWorkerCompleted += (s, args)
                =>
            {
                bg.Dispose();
            };
            // OnPackageLesson runs on a worker thread. Completion only disposes the worker; the UI
            // is reset by OnPackageEnd or by the error path in OnPackageLesson.
            bg.RunWorkerAsync();

        }
        /// <summary>
        /// Builds a course description for the packager and runs the packaging synchronously on the
        /// worker thread, while the packager's events report progress. Setup failures show an error
        /// and re-enable the UI here.
        /// </summary>
        private void OnPackageLesson(object sender, DoWorkEventArgs e)
        {
            try
            {
                // Get our package description
                CourseDescription cd = _db.Course.GetCourseDescription(true);

                // Get our export properties
                PersistedPropertiesCollection ppcZipExportProps = null;
                if (_zipPackage)
                {
                    ppcZipExportProps = cd.ProjectProperties.GetPPC("Export", new PersistedPropertiesCollection("properties"));
                    // The zip takes the file-name-safe lesson title, for example "Lesson.zip" for
                    // an untitled lesson.
                    ppcZipExportProps.SetString("ZipFilename", GetValidLessonName() + ".zip", EncodingTypes.None);
                }
                // Create the packager course description
                CourseDescription packageCD = Packager.CreatePackagerCourseDescription(
                    cd.Title,
                    cd.Identifier,
                    cd.Map,
                    cd.LessonDescriptions,
                    cd.ProjectProperties,
                    null,           // No import properties
                    ppcZipExportProps,  // our export properties, if any
                    null,           // No Csv output
                    this._exportPath,        // Our export path
                    null);          // no web path

                // With zipping, the packager builds a zip and deletes the loose export files
                // afterwards. Without it, OmitCreatingFolder is passed and the files go to the
                // export path, which in that case is the chosen folder itself.
                PackageOptions options = PackageOptions.None;

                // Set our options depending on the package option for zip/no zip
                if (_zipPackage)
                {
                    options |= PackageOptions.CreateZipFile | PackageOptions.DeleteExportFilesAfterZip;
                }
                else
                {
                    options |= PackageOptions.OmitCreatingFolder;
                }


                // Do our package lesson
                _packager.PackageLesson(this.Lesson.LessonID, packageCD, _db, options);
            }
            catch (Exception ex)
            {
                // Give error message
                Dispatcher.Invoke(() => MessageBox.Show(Window.GetWindow(this), string.Format("There was an error while preparing the lesson for packaging.\n\nError: {0}", ex.Message),
                                "Packaging Error", MessageBoxButton.OK, MessageBoxImage.Error));
                // A failure here happens before packaging starts, so PackageEnd may not fire; the
                // buttons are re-enabled here.
                Dispatcher.Invoke(new Action(() => this.IsNotPackaging = true));
                return;
            }

        }

        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            if (this.NavigationService.CanGoBack)
            {
                this.NavigationService.GoBack();
            }
        }

        private void OnCancelClick(object sender, RoutedEventArgs e)
        {
            // Only asks the packager to stop. OnPackageEnd checks Cancelled and skips the error
            // summary and completion message.
            if (_packager != null)
            {
                // Set the cancel flag for the packager.
                _packager.Cancel();
            }
        }

        private void OnLogSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            DataGrid viewer = e.Source as DataGrid;
            // SelectedItem is null when the selection clears, so nothing is scrolled.
            if (viewer.SelectedItem != null)
            {
                viewer.ScrollIntoView(viewer.SelectedItem);
            }
        }
        #endregion

        #region Events from packager

        private void OnPackageBegin(object sender, EventArgs e)
        {
            // Update UI
            if (!Dispatcher.CheckAccess())
            {
                // Invoke blocks the packager's thread until the UI thread has handled the event,
                // so events are processed in order.
                Dispatcher.Invoke(new Action(() => OnPackageBegin(sender, e)));
                return;
            }

            this.IsNotPackaging = false;

            // Log the start of packaging
            this._statusLog.Enqueue(new EventMessage("Packaging started.", PackageProgressEventTypes.Information));
            this.NotifyPropertyChanged("StatusLog");
        }

        private void OnPackageProgress(object sender, PackageProgressEventArgs e)
        {
            // Update UI
            if (!Dispatcher.CheckAccess())
            {
                // Because Invoke is synchronous, the packager waits while a message box is open
                // here, and a cancel choice reaches it before it goes on.
                Dispatcher.Invoke(new Action(() => OnPackageProgress(sender, e)));
                return;
            }

            // Gathered across the switch so Cancel is called once, after the log notice has been
            // raised.
            bool bCancelPackaging = false;

            Window window = Window.GetWindow(this);
            switch (e.EventType)
            {
                case PackageProgressEventTypes.Warning:
                    switch (e.WarningType)
                    {
                        case PackagerWarningTypes.MissingMediaWarning:
                            //Log the error
                            this._packagingErrors.TryAdd(this._packagingErrors.Count, e.Message);
                            this._statusLog.Enqueue(new EventMessage(e.Message + "  Run The Missing Media Report for more information.", PackageProgressEventTypes.Warning));
                            break;
                        case PackagerWarningTypes.NonfatalPackagingWarning:
                        case PackagerWarningTypes.CleanerWarning:
                        case PackagerWarningTypes.AssetManagerWarning:
                            // These warnings are not logged or summarized; the user only decides
                            // whether to stop.
                            if (MessageBox.Show(window, string.Format("{0}{1}{1}{2}", e.Message, "\n", "Would you like to cancel packaging?"), "Warning", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                            {
                                bCancelPackaging = true;
                            }
                            break;
                        default:
                            break;
                    }

                    break;
                case PackageProgressEventTypes.Error:
                    //Log the error
                    this._packagingErrors.TryAdd(this._packagingErrors.Count, e.Message);

                    if (MessageBox.Show(window, string.Format("{0}{1}{1}{2}{1}{1}{3}", e.Message, "\n", "Would you like to cancel packaging?", e.Exception), "Packaging Error", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        bCancelPackaging = true;
                    }
                    break;
                // Fatal events always cancel, with or without an exception. They are shown to the
                // user but neither logged nor added to the summary.
                case PackageProgressEventTypes.Fatal:
                    if (e.Exception != null)
                    {
                        bCancelPackaging = true;
                        MessageBox.Show(window, string.Format("{0}{1}{1}{2}", e.Message, "\n", e.Exception), "Fatal Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    else
                    {
                        bCancelPackaging = true;
                        MessageBox.Show(window, e.Message, "Fatal Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    }
                    break;
                case PackageProgressEventTypes.Information:
                    this._statusLog.Enqueue(new EventMessage(e.Message, PackageProgressEventTypes.Information));
                    break;
            }
            // Raised after every event, even one that added nothing to the log.
            this.NotifyPropertyChanged("StatusLog");


            if (bCancelPackaging == true)
            {
                _packager.Cancel();
            }
        }

        private void OnPackageEnd(object sender, EventArgs e)
        {
            // Update UI
            if (!Dispatcher.CheckAccess())
            {
                Dispatcher.Invoke(new Action(() => OnPackageEnd(sender, e)));
                return;
            }
            // Set before the Cancelled check, so cancelled runs also re-enable the buttons.
            this.IsNotPackaging = true;

            // A cancelled run ends without the error summary or the completion line.
            if (_packager.Cancelled == true)
            {
                return;
            }

            //Show errors for lesson if we have any
            if (this._packagingErrors.Count > 0)
            {

                MessageBox.Show(Window.GetWindow(this), string.Format("The following errors occurred during the packaging proecess:\n\n{0}", GetPackagingErrors()), "Packaging Errors", MessageBoxButton.OK, MessageBoxImage.Asterisk);
            }
            this._statusLog.Enqueue(new EventMessage("Packaging complete.", PackageProgressEventTypes.Information));
            this.NotifyPropertyChanged("StatusLog");
        }

        private void OnPackageZipProgress(object sender, PackageZipProgressEventArgs e)
        {
        }
        #endregion

        #region private methods
        /// <summary>
        /// Makes the lesson title usable as a file name. A blank or whitespace-only title becomes
        /// "Lesson", and each invalid file-name character becomes '_'; for example, "A/B" becomes
        /// "A_B".
        /// </summary>
        private string GetValidLessonName()
        {
            string filename = string.IsNullOrWhiteSpace(this.Lesson.Title) ? "Lesson" : this.Lesson.Title;

            //Remove path invalid chars
            if (filename.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                foreach (char c in Path.GetInvalidFileNameChars())
                {
                    filename = filename.Replace(c, '_');
                }
            }

            return filename;
        }

        /// <summary>
        /// Joins the recorded messages, each followed by a newline, in the dictionary's enumeration
        /// order. An empty map gives an empty string.
        /// </summary>
        private string GetPackagingErrors()
        {
            string errors = "";
            foreach (var errKVPair in this._packagingErrors)
            {
                errors += errKVPair.Value + "\n";
            }

            return errors;
        }

        /// <summary>
        /// Returns true without asking when the folder is missing or empty. It runs off the UI
        /// thread, so only the question itself is marshalled to the owner's dispatcher, and a Yes
        /// answer returns true.
        /// </summary>
        private bool ConfirmOverwriteFolder(string exportFolder, Window owner)
        {
            DirectoryInfo di = new DirectoryInfo(exportFolder);
            if (!di.Exists || !di.EnumerateFileSystemInfos().Any())
            {
                return true;
            }

            // Ask the question on the owner window's dispatcher.
            return owner.Dispatcher.Invoke(() => MessageBox.Show(owner, exportFolder + "\nThis folder already contains files.\n\nIf the files in the existing folder have the same name as any of the packaged files, they will be replaced. Do you still want to use this folder?", "Remove Files", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes);
        }
        #endregion
        /// <summary>
        /// One row of the log: its text, and the message type that the converter below turns into
        /// an icon path.
        /// </summary>
        public class EventMessage
        {
            public EventMessage(String text, PackageProgressEventTypes messageType)
            {
                this.Text = text;
                this.MessageType = messageType;
            }

            public String Text { get; set; }
            public PackageProgressEventTypes MessageType { get; set; }
        }
    }



    public class PackagingMessageTypeConverter : System.Windows.Data.IValueConverter
    {
        #region IValueConverter Members

        /// <summary>
        /// The value must be a PackageProgressEventTypes, or the cast throws. Only Warning gets the
        /// warning icon; every other type, Error and Fatal included, falls through to the info
        /// icon.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Converts a packaging message type to the path of its icon.
            if ((PackageProgressEventTypes)value == PackageProgressEventTypes.Information)
                return @"../../Images/icon-info16.png";
            else if ((PackageProgressEventTypes)value == PackageProgressEventTypes.Warning)
                return @"../../Images/icon-warning16.png";
            else
                return @"../../Images/icon-info16.png";
        }
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotSupportedException();
        }

        #endregion
    }
}
