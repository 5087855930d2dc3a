/*
 * Shows the recently used projects and lessons kept by the shared reference manager, lets the user
 * remove entries, and opens the selected project or lesson. Refresh trims the stored references to
 * the limit, reads them on a BackgroundWorker, and refills the two bound collections when the
 * worker completes. Opening a project or lesson runs in a fixed order: BeginProjectOpen disables
 * the main window, ProjectSwitchPreparation.PrepareAsync runs, then a second worker resolves and
 * loads the database. A completion handler stores the result in StateData, awaits DatabaseLoaded
 * and, for a lesson, loads the lesson as well. EndProjectOpen re-enables the window and clears the
 * pending state, and a load that fails drops the reference and saves the list to application
 * settings.
 */
namespace ImpressionScribe.UserControls
{
    using Impression.Components;
    using Impression.Persistence;
    using ImpressionScribe.Dialogs;
    using ImpressionScribe.Properties;
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
	using System.ComponentModel;
	using System.Linq;
	using System.Threading.Tasks;
	using System.Windows;
	using System.Windows.Controls;
	using System.Windows.Input;
	using System.Windows.Media;

    /// <summary>
    /// Holds one template file name together with its error text; the constructor takes non-null
    /// strings, but the properties are nullable and can be set to null afterwards.
    /// </summary>
    internal class TemplateImportErrors
    {
        public string? TemplateFilename { get; set; }
        public string? Error { get; set; }
        public TemplateImportErrors(string templateFilename, string error)
        {
            this.TemplateFilename = templateFilename;
            this.Error = error;
        }
    }

	/// <summary>
	/// Interaction logic for RecentList.xaml
	/// </summary>
	public partial class RecentList : UserControl, INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// Declared as a Func returning Task so that the completion handlers can await the
        /// subscriber before going on; with several subscribers, Invoke on a multicast delegate
        /// returns only the last subscriber's Task, so only that one is awaited.
        /// </summary>
        public event Func<object?, DatabaseLoadedEventArgs, Task>? DatabaseLoaded;
        /// <summary>
        /// Raised only on the project path, from its finally block after EndProjectOpen, and only
        /// when the load result was Success or Loaded and no exception escaped first.
        /// </summary>
        public event EventHandler? ProjectOpened;
        /// <summary>
        /// Raised only when LessonInitializer.LoadLesson reports Success for the selected lesson.
        /// </summary>
        public event EventHandler? LessonLoaded;
        /// <summary>
        /// Replaced by a new worker on each Refresh; the DoWork handler reads CancellationPending
        /// from this field.
        /// </summary>
        private BackgroundWorker? _referenceLoaderWorker;
        private BackgroundWorker? _projectLoadWorker;
        /// <summary>
        /// Set on the UI thread before RunWorkerAsync and read by OnDatabaseLoaderWorkerDoWork on
        /// the worker thread, then used again by the completion handlers to remove a reference that
        /// failed.
        /// </summary>
        private DatabaseReference? _projectToLoad;
        /// <summary>
        /// The main window disabled during an open, together with its earlier IsEnabled value, so
        /// EndProjectOpen can restore that value rather than forcing it to true.
        /// </summary>
        private Window? _projectOpenOwner;
        private bool _projectOpenWasEnabled;
        /// <summary>
        /// True from BeginProjectOpen until EndProjectOpen, including the whole time the load
        /// worker runs; while it is set, both open handlers ignore further clicks.
        /// </summary>
        private bool _projectOpenPending;
        /// <summary>
        /// Covers the click handler while it awaits PrepareAsync; it is cleared in that handler's
        /// finally, while _projectOpenPending stays set if a worker was started.
        /// </summary>
        private bool _preparingProjectOpen;
        /// <summary>
        /// Result of PrepareAsync; its AbandonedDatabase and AbandonedLesson are handed to
        /// DatabaseInitializer.LoadDatabase, and EndProjectOpen clears it.
        /// </summary>
        private ProjectSwitchPreparation? _switchPreparation;
        /// <summary>
        /// Longest time ResolveProjectReference waits for a reference to resolve before it throws a
        /// TimeoutException.
        /// </summary>
        internal TimeSpan ProjectResolveTimeout = TimeSpan.FromSeconds(15);
        #endregion

        #region Constructor
        public RecentList()
        {
            InitializeComponent();
            // Binds the XAML to this control, so RecentProjects, RecentLessons and StatusMessage
            // resolve against its own properties.
            this.DataContext = this;
        }
        #endregion

        #region Public properties

        /// <summary>
        /// Read when a lesson is opened to choose a ReadOnly lock over an Editor lock.
        /// </summary>
        public bool OpenReadOnly { protected get; set; }

        /// <summary>
        /// Set by OnOpenLessonClick and read by OnDatabaseAndLessonLoaderWorkerComplete to find and
        /// open the lesson once its database is loaded.
        /// </summary>
        private LessonReference? _lastSelectedLesson;
        private ObservableCollection<DatabaseReference> _recentProjects = new ObservableCollection<DatabaseReference>();
        /// <summary>
        /// The setter replaces the whole collection and raises PropertyChanged; the handlers here
        /// instead Clear and Add on the existing instance, which ObservableCollection reports on
        /// its own.
        /// </summary>
        public ObservableCollection<DatabaseReference> RecentProjects
        {
            get { return _recentProjects; }
            set
            {
                _recentProjects = value;
                NotifyPropertyChanged("RecentProjects");
            }
        }

        private ObservableCollection<LessonReference> _recentLessons = new ObservableCollection<LessonReference>();
        public ObservableCollection<LessonReference> RecentLessons
        {
            get { return _recentLessons; }
            set
            {
                _recentLessons = value;
                NotifyPropertyChanged("RecentLessons");
            }
        }

        private string _statusMessage = string.Empty;
        /// <summary>
        /// Bound status text; PrepareAsync also writes to it through the callback passed in the
        /// open handlers.
        /// </summary>
        public string StatusMessage
        {
            get { return _statusMessage; }
            set
            {
                _statusMessage = value;
                NotifyPropertyChanged("StatusMessage");
            }
        }
        #endregion

        #region INotifyPropertyChanged Members
        public event PropertyChangedEventHandler? PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
        #endregion
        #region Public methods
        /// <summary>
        /// Returns at once while a previous load is still running, so that two workers never refill
        /// the lists together. Trimming runs first, so the worker reads the list already cut to the
        /// limit. A new worker is created on every call, and its completion handler refills the
        /// collections and hides the busy indicator.
        /// </summary>
        public void Refresh()
        {
            // A null worker means none has run yet, which counts as not busy.
            if (_referenceLoaderWorker?.IsBusy ?? false)
                return;

            TrimRecentReferencesToLimit();

            this._busyIndicator.IsBusy = true;
            this.StatusMessage = "Loading recent items...";

            _referenceLoaderWorker = new BackgroundWorker();
            _referenceLoaderWorker.WorkerSupportsCancellation = true;
            _referenceLoaderWorker.WorkerReportsProgress = true;

            _referenceLoaderWorker.DoWork += OnReferenceManagerWorkerDoWork;
            _referenceLoaderWorker.RunWorkerCompleted += OnReferenceManagerWorkerComplete;
            _referenceLoaderWorker.RunWorkerAsync();
        }
        /// <summary>
        /// Cancels only the reference loader; a project load already in progress keeps running.
        /// </summary>
        public void CancelWorkers()
        {
            _referenceLoaderWorker?.CancelAsync();
        }
        #endregion
        #region Event handlers
        /// <summary>
        /// Refreshes only when the control is visible; a control loaded while hidden instead
        /// cancels any running workers.
        /// </summary>
        private void OnUserControlLoaded(object sender, RoutedEventArgs e)
        {
            if (IsVisible)
            {
                Refresh();
                return;
            }

            _referenceLoaderWorker?.CancelAsync();
            _projectLoadWorker?.CancelAsync();
        }
        private void OnUserControlUnloaded(object sender, RoutedEventArgs e)
        {
            _referenceLoaderWorker?.CancelAsync();
            _projectLoadWorker?.CancelAsync();
        }
        /// <summary>
        /// Hiding the control cancels both workers; becoming visible again does not refresh from
        /// here.
        /// </summary>
        private void OnUserControlVisiblityChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.IsVisible == false)
            {
                _referenceLoaderWorker?.CancelAsync();
                _projectLoadWorker?.CancelAsync();
            }
        }
        private void OnRefreshClick(object sender, RoutedEventArgs e)
        {
            this.Refresh();
        }
        /// <summary>
        /// Walks up the tree from the element that was clicked to its ListBoxItem and selects it,
        /// so that the context menu commands, which read SelectedItem, act on the row under the
        /// pointer. A click outside any row clears the selection, so the remove commands then do
        /// nothing. Any exception is ignored.
        /// </summary>
        private void OnListBoxPreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            try
            {
                if (sender is not ListBox listBox)
                    return;

                DependencyObject? dependencyObject = e.OriginalSource as DependencyObject;
                // The walk ends on an item, or on null when GetParentObject reaches the top of the
                // tree or meets an element it cannot climb from.
                while (dependencyObject != null && dependencyObject is ListBoxItem == false)
                    dependencyObject = this.GetParentObject(dependencyObject);

                if (dependencyObject is ListBoxItem item)
                {
                    item.IsSelected = true; // select the item under the mouse pointer
                    item.Focus();           // focus the item so the context menu acts on the correct row
                    return;
                }

                // No item under the cursor.
                listBox.SelectedItem = null;
            }
            catch (Exception)
            {
            }

        }
        /// <summary>
        /// Removes the entry from the reference manager and from the bound collection, then saves;
        /// both removals are needed, since a later Refresh rebuilds the list from the manager.
        /// </summary>
        private void OnRemoveRecentProjectClick(object sender, RoutedEventArgs e)
        {
            
            DatabaseReference? selectedDatabaseReference = this.RecentProjectsList?.SelectedItem as DatabaseReference;

            if (selectedDatabaseReference == null)
                return;

            if (MessageBox.Show("Remove from recent list?", "Confirm", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            DatabaseInitializer.referenceManager.Remove(selectedDatabaseReference);
            this._recentProjects.Remove(selectedDatabaseReference);
            SaveRecentReferences();
        }

        private void OnRemoveRecentLessonClick(object sender, RoutedEventArgs e)
        {
            
            LessonReference? selectedDatabaseReference = this.RecentLessonsList?.SelectedItem as LessonReference;

            if (selectedDatabaseReference == null)
                return;

            if (MessageBox.Show("Remove from recent list?", "Confirm", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            DatabaseInitializer.referenceManager.Remove(selectedDatabaseReference);
            this._recentLessons.Remove(selectedDatabaseReference);
            SaveRecentReferences();
        }

        /// <summary>
        /// Stores the whole manager as a JSON string in the MostRecentlyUsedData setting and saves
        /// the settings; does nothing when the manager is null.
        /// </summary>
        private void SaveRecentReferences()
        {
            if (DatabaseInitializer.referenceManager == null)
                return;

            Properties.Settings.Default.MostRecentlyUsedData = DatabaseInitializer.referenceManager.ToJsonString();
            Settings.Default.Save();
        }

        /// <summary>
        /// Removes every reference whose index is at or past ReferenceLimit, for projects and
        /// lessons separately. For example, with a limit of 10 and 13 project references, indices
        /// 10, 11 and 12 are removed. Each list is taken once before the loop, so the indices refer
        /// to that list and not to the shrinking manager. Settings are saved only when something
        /// was removed.
        /// </summary>
        private void TrimRecentReferencesToLimit()
        {
            if (DatabaseInitializer.referenceManager == null)
                return;

            bool changed = false;
            List<DatabaseReference> databaseReferences = DatabaseInitializer.referenceManager.GetDatabaseReferences();
            for (int i = DatabaseInitializer.ReferenceLimit; i < databaseReferences.Count; i++)
            {
                DatabaseInitializer.referenceManager.Remove(databaseReferences[i]);
                changed = true;
            }

            List<LessonReference> lessonReferences = DatabaseInitializer.referenceManager.GetLessonReferences(false);
            for (int i = DatabaseInitializer.ReferenceLimit; i < lessonReferences.Count; i++)
            {
                DatabaseInitializer.referenceManager.Remove(lessonReferences[i]);
                changed = true;
            }

            if (changed)
                SaveRecentReferences();
        }

        /// <summary>
        /// Loads the selected recent project. The guard flags stop a second open while one is being
        /// prepared or loaded. When PrepareAsync returns null, or nothing is selected, no worker
        /// starts and the finally block ends the open. When the worker does start, EndProjectOpen
        /// is left to OnDatabaseLoaderWorkerComplete, so the main window stays disabled until the
        /// load finishes.
        /// </summary>
        private async void OnOpenDatabaseClick(object sender, RoutedEventArgs e)
        {
            if (_projectOpenPending || _preparingProjectOpen)
                return;

            _preparingProjectOpen = true;
            bool workerStarted = false;
            try
            {
                BeginProjectOpen();
                this._busyIndicator.IsBusy = true;
                // Any earlier state needed for the switch is prepared here; the callback shows its
                // progress messages in StatusMessage.
                _switchPreparation = await ProjectSwitchPreparation.PrepareAsync(message => this.StatusMessage = message);
                if (_switchPreparation == null)
                    return;

                // SelectedItem is null when nothing is selected, which leads to the error dialog
                // with "Unknown" as the error.
                this._projectToLoad = this.RecentProjectsList?.SelectedItem as DatabaseReference;

                if (this._projectToLoad != null)
                {
                    this.StatusMessage = "Loading Project.";

                    this._projectLoadWorker = new BackgroundWorker();
                    this._projectLoadWorker.WorkerSupportsCancellation = true;
                    this._projectLoadWorker.WorkerReportsProgress = true;
                    this._projectLoadWorker.DoWork += OnDatabaseLoaderWorkerDoWork;
                    this._projectLoadWorker.RunWorkerCompleted += OnDatabaseLoaderWorkerComplete;
                    this._projectLoadWorker.RunWorkerAsync();
                    workerStarted = true;
                }
                else
                {
                    MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Project load failed.\n\nError: {0}", "Unknown"), "Project load Error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                // The finally block calls EndProjectOpen again because workerStarted is still
                // false; the second call only resets the fields, since the owner was already set
                // to null.
                EndProjectOpen();
                MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Project load failed.\n\nError: {0}", ex.Message), "Project load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                _preparingProjectOpen = false;
                if (!workerStarted)
                    EndProjectOpen();
            }
        }

        /// <summary>
        /// Works like OnOpenDatabaseClick, but takes the project from the selected lesson's
        /// DatabaseReference and completes through OnDatabaseAndLessonLoaderWorkerComplete, which
        /// then opens the lesson.
        /// </summary>
        private async void OnOpenLessonClick(object sender, RoutedEventArgs e)
        {
            if (_projectOpenPending || _preparingProjectOpen)
                return;

            _preparingProjectOpen = true;
            bool workerStarted = false;
            try
            {
                BeginProjectOpen();
                this._busyIndicator.IsBusy = true;
                _switchPreparation = await ProjectSwitchPreparation.PrepareAsync(message => this.StatusMessage = message);
                if (_switchPreparation == null)
                    return;

                this._lastSelectedLesson = this.RecentLessonsList.SelectedItem as LessonReference;
                this._projectToLoad = this._lastSelectedLesson.DatabaseReference;

                if (this._projectToLoad != null)
                {
                    this.StatusMessage = "Loading Project.";
                    this._projectLoadWorker = new BackgroundWorker();
                    this._projectLoadWorker.WorkerSupportsCancellation = true;
                    this._projectLoadWorker.WorkerReportsProgress = true;
                    this._projectLoadWorker.DoWork += OnDatabaseLoaderWorkerDoWork;
                    this._projectLoadWorker.RunWorkerCompleted += OnDatabaseAndLessonLoaderWorkerComplete;
                    this._projectLoadWorker.RunWorkerAsync();
                    workerStarted = true;
                }
                else
                {
                    MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Project load failed.\n\nError: {0}", "Unknown"), "Project load Error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                EndProjectOpen();
                MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Lesson load failed.\n\nError: {0}", ex.Message), "Lesson load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                _preparingProjectOpen = false;
                if (!workerStarted)
                    EndProjectOpen();
            }
        }

        /// <summary>
        /// Refills both collections at once from the reference manager on the calling thread; does
        /// nothing when the manager is null.
        /// </summary>
        private void RebuildRecentLists()
        {
            if (DatabaseInitializer.referenceManager == null)
                return;

            List<DatabaseReference> databaseReferences = DatabaseInitializer.referenceManager.GetDatabaseReferences();
            List<LessonReference> lessonReferences = DatabaseInitializer.referenceManager.GetLessonReferences(false);

            this._recentProjects.Clear();
            this._recentLessons.Clear();

            foreach (DatabaseReference databaseReference in databaseReferences)
                this._recentProjects.Add(databaseReference);

            foreach (LessonReference lessonReference in lessonReferences)
                this._recentLessons.Add(lessonReference);
        }

        /// <summary>
        /// Refills only the project list from the manager and leaves the lesson list as it is; the
        /// project completion handler calls it after Success and Loaded.
        /// </summary>
        private void RebuildRecentProjectsOnly()
        {
            if (DatabaseInitializer.referenceManager == null)
                return;

            List<DatabaseReference> databaseReferences = DatabaseInitializer.referenceManager.GetDatabaseReferences();
            this._recentProjects.Clear();

            foreach (DatabaseReference databaseReference in databaseReferences)
                this._recentProjects.Add(databaseReference);
        }

        /// <summary>
        /// Runs on the worker thread. A database equal to StateData.Database is reported as Loaded
        /// without loading it again; any other database goes through
        /// DatabaseInitializer.LoadDatabase along with the prepared items being abandoned. A
        /// TimeoutException from ResolveProjectReference leaves this method and reaches the
        /// completion handler as e.Error.
        /// </summary>
        private void OnDatabaseLoaderWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            Impression.DB.ContentDatabase? database = this.ResolveProjectReference(_projectToLoad!);

            DatabaseLoadResults result = DatabaseLoadResults.Unknown;
            string status = string.Empty;
            if (database != null)
            {
                if (StateData.Database == null || database.Equals(StateData.Database) == false)
                {
                    result = DatabaseInitializer.LoadDatabase(database, _switchPreparation?.AbandonedDatabase, _switchPreparation?.AbandonedLesson);
                    status = DatabaseInitializer.StatusMessage;
                }
                else
                {
                    result = DatabaseLoadResults.Loaded;
                    status = "Project already loaded.";
                }
            }
            else
            {
                result = DatabaseLoadResults.Failed;
                status = "No project to load.";
            }

            // The result is set before the cancel check; when Cancel is set, reading e.Result in
            // the completion handler throws, which is why both completion handlers test Cancelled
            // first.
            e.Result = new DatabaseLoadStatusEventArgs(result, status, database);

            if (_projectLoadWorker != null && _projectLoadWorker.CancellationPending)
                e.Cancel = true;
        }
        /// <summary>
        /// Runs on the UI thread once the load worker ends. Each path finishes in the finally
        /// block, which always calls EndProjectOpen and raises ProjectOpened only after Success or
        /// Loaded. Success sets StateData before DatabaseLoaded is raised, so subscribers already
        /// see the new database. Results that fail remove the reference, save the list, refresh it
        /// and show the status message.
        /// </summary>
        private async void OnDatabaseLoaderWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            bool projectOpened = false;
            try
            {
                if (e.Error != null)
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.Error).Throw();

                if (e.Cancelled)
                {
                    this._busyIndicator.IsBusy = false;
                    return;
                }

                if (e.Result is DatabaseLoadStatusEventArgs result)
                {
                    switch (result.Result)
                    {
                        case DatabaseLoadResults.Invalid:
                            DatabaseInitializer.referenceManager.Remove(_projectToLoad!);
                            SaveRecentReferences();
                            Refresh();
                            MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Database is invalid.\n\nError: {0}", string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Unknown" : DatabaseInitializer.StatusMessage), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                            break;

                        case DatabaseLoadResults.Success:
                            // Uses the properties that came with the load result and falls back to
                            // reading them from the loaded course when they are missing.
                            PersistedPropertiesCollection? projectProps = result.ProjectProperties;
                            if (projectProps == null)
                                projectProps = result.Database!.Course.GetProjectProperties();
                            StateData.Database = result.Database!;
                            StateData.ProjectProps = projectProps;
                            RebuildRecentProjectsOnly();

                            if (DatabaseLoaded != null)
                                await DatabaseLoaded.Invoke(this, new DatabaseLoadedEventArgs(ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadTypes.User));
                            projectOpened = true;
                            break;
                        // The requested project is already the current database, so only the
                        // project list is refreshed.
                        case DatabaseLoadResults.Loaded:
                            projectOpened = true;
                            RebuildRecentProjectsOnly();
                            break;
                        case DatabaseLoadResults.Failed:
                        case DatabaseLoadResults.Canceled:
                        case DatabaseLoadResults.Missing:
                        default:
                            DatabaseInitializer.referenceManager.Remove(_projectToLoad!);
                            SaveRecentReferences();
                            Refresh();
                            MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Database failed to load.\n\nError: {0}", string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Unknown" : DatabaseInitializer.StatusMessage), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                            break;
                    }
                }
                else
                {
                    DatabaseInitializer.referenceManager.Remove(_projectToLoad!);
                    SaveRecentReferences();
                    Refresh();
                    MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Database failed to load.\n\nError: {0}", string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Unknown" : DatabaseInitializer.StatusMessage), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                }
                this._busyIndicator.IsBusy = false;
            }
            catch (Exception ex)
            {
                // When an exception escapes after DatabaseLoaded is raised but before
                // projectOpened is set, ProjectOpened is not raised.
                DatabaseFailure.Report("load the project", ex);
            }
            finally
            {
                // The window is re-enabled before ProjectOpened is raised, so subscribers run with
                // the UI usable again.
                EndProjectOpen();
                if (projectOpened)
                    ProjectOpened?.Invoke(this, EventArgs.Empty);
            }
        }

        /// <summary>
        /// Same checks as the project completion handler, but failed results remove the lesson
        /// reference, DatabaseLoaded uses the Auto load type, and ProjectOpened is never raised.
        /// After Success or Loaded it looks up the selected lesson in StateData.Database and loads
        /// it with the lock type chosen by OpenReadOnly.
        /// </summary>
        private async void OnDatabaseAndLessonLoaderWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            // Initialize lesson
            try
            {
                if (e.Error != null)
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.Error).Throw();

                if (e.Cancelled)
                {
                    this._busyIndicator.IsBusy = false;
                    return;
                }

                if (e.Result is DatabaseLoadStatusEventArgs result)
                {
                    switch (result.Result)
                    {
                        // Loaded means the lesson's project is already current, so the code goes
                        // straight to opening the lesson.
                        case DatabaseLoadResults.Loaded:
                            break;
                        case DatabaseLoadResults.Invalid:
                            DatabaseInitializer.referenceManager.Remove(_lastSelectedLesson!);
                            SaveRecentReferences();
                            Refresh();
                            MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Database is invalid.\n\nError: {0}", string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Unknown" : DatabaseInitializer.StatusMessage), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        case DatabaseLoadResults.Success:
                            PersistedPropertiesCollection? projectProps = result.ProjectProperties;
                            if (projectProps == null)
                                projectProps = result.Database!.Course.GetProjectProperties();
                            StateData.Database = result.Database!;
                            StateData.ProjectProps = projectProps;
                            if (this.DatabaseLoaded != null)
                                await this.DatabaseLoaded.Invoke(this, new DatabaseLoadedEventArgs(ImpressionScribe.Dialogs.ProjectLoader.ProjectLoadTypes.Auto));
                            break;
                        case DatabaseLoadResults.Failed:
                        case DatabaseLoadResults.Canceled:
                        case DatabaseLoadResults.Missing:
                        default:
                            DatabaseInitializer.referenceManager.Remove(_lastSelectedLesson!);
                            SaveRecentReferences();
                            Refresh();
                            MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Database failed to load.\n\nError: {0}", string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Unknown" : DatabaseInitializer.StatusMessage), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                    }
                }
                else
                {
                    DatabaseInitializer.referenceManager.Remove(_projectToLoad!);
                    SaveRecentReferences();
                    Refresh();
                    MessageBox.Show(System.Windows.Application.Current.MainWindow, string.Format("Database failed to load.\n\nError: {0}", string.IsNullOrEmpty(DatabaseInitializer.StatusMessage) ? "Unknown" : DatabaseInitializer.StatusMessage), "Database Status", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Get lessons in memory and open the selected lesson
                if (StateData.Database == null)
                    return;

                // Looks up the lesson in the database that is now current; a null result means the
                // lesson no longer exists there.
                Impression.Persistence.Lesson? lesson = this._lastSelectedLesson!.GetLesson(StateData.Database);
                if (lesson != null)
                {
                    Impression.DB.LessonLockTypes lockType = this.OpenReadOnly ? Impression.DB.LessonLockTypes.ReadOnly : Impression.DB.LessonLockTypes.Editor;
                    if (LessonInitializer.LoadLesson(lesson, StateData.Database, lockType) == LessonLoadResults.Success)
                    {
                        LessonLoaded?.Invoke(this, EventArgs.Empty);
                        // Refreshes the lists after a lesson loads successfully.
                        Refresh();
                    }
                }
                else
                {
                    // A missing lesson shows its title and the project's title, then its reference
                    // is removed and the list saved so it no longer shows.
                    MessageBox.Show(string.Format("Lesson not found. \n\nLesson title: {0} \n\nProject title: {1}", this._lastSelectedLesson.Title, StateData.Database.Title));

                    // Remove lesson reference from collection
                    if (DatabaseInitializer.referenceManager != null)
                    {
                        DatabaseInitializer.referenceManager.Remove(_lastSelectedLesson!);
                        SaveRecentReferences();
                        Refresh();
                    }
                }
                this._busyIndicator.IsBusy = false;
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("load the project", ex);
            }
            finally
            {
                EndProjectOpen();
            }
        }

        /// <summary>
        /// Disables the main window for the whole open, from preparation until the worker
        /// completes, and remembers whether it was already disabled so EndProjectOpen restores that
        /// state.
        /// </summary>
        private void BeginProjectOpen()
        {
            this._projectOpenPending = true;
            this._projectOpenOwner = System.Windows.Application.Current.MainWindow;
            this._projectOpenWasEnabled = this._projectOpenOwner.IsEnabled;
            this._projectOpenOwner.IsEnabled = false;
        }

        /// <summary>
        /// Runs reference.GetDatabase on the thread pool and blocks the calling worker thread for
        /// at most ProjectResolveTimeout. When the delay finishes first, a continuation logs any
        /// later fault without telling the user, and a TimeoutException is thrown while the lookup
        /// keeps running with its result ignored. For example, with 15 seconds and a server that
        /// answers after 20, the timeout is thrown at 15 seconds. It is called from DoWork, so the
        /// UI thread is not blocked.
        /// </summary>
        private Impression.DB.ContentDatabase? ResolveProjectReference(DatabaseReference reference)
        {
            Task<Impression.DB.ContentDatabase?> resolution = Task.Run(() => reference.GetDatabase());
            if (Task.WhenAny(resolution, Task.Delay(ProjectResolveTimeout)).GetAwaiter().GetResult() != resolution)
            {
                resolution.ContinueWith(t => DatabaseFailure.Report("resolve a recent project", t.Exception, notifyUser: false), TaskContinuationOptions.OnlyOnFaulted);
                throw new TimeoutException("The server did not respond while opening the recent project. The current project has not been changed. Check the connection and try again.");
            }

            // GetAwaiter().GetResult() throws the task's own exception instead of wrapping it in
            // an AggregateException.
            return resolution.GetAwaiter().GetResult();
        }

        /// <summary>
        /// Undoes BeginProjectOpen and clears the preparation; it can be called more than once,
        /// because the owner is restored only while it is still set.
        /// </summary>
        private void EndProjectOpen()
        {
            this._projectOpenPending = false;
            _switchPreparation = null;
            this._busyIndicator.IsBusy = false;
            if (this._projectOpenOwner != null)
                this._projectOpenOwner.IsEnabled = this._projectOpenWasEnabled;
            this._projectOpenOwner = null;
        }

        /// <summary>
        /// Runs on the worker thread and reads both reference lists. When the manager is null,
        /// Result stays null and the completion handler changes nothing but the busy indicator.
        /// </summary>
        private void OnReferenceManagerWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            if (DatabaseInitializer.referenceManager == null)
                return;

            Impression.Components.ReferenceManager manager = DatabaseInitializer.referenceManager;
            List<DatabaseReference> databaseReferences = manager.GetDatabaseReferences();
            List<LessonReference> lessonReferences = manager.GetLessonReferences(false);

            e.Result = new Tuple<List<DatabaseReference>, List<LessonReference>>(databaseReferences, lessonReferences);

            if (this._referenceLoaderWorker != null && this._referenceLoaderWorker.CancellationPending)
                e.Cancel = true;
        }
        /// <summary>
        /// Checks Cancelled before Result because reading Result after a cancel throws; errors are
        /// reported and leave the lists unchanged. Lists are cleared and refilled in place so the
        /// bindings keep the same collection instances, and the finally block hides the busy
        /// indicator on every path.
        /// </summary>
        private void OnReferenceManagerWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (e.Cancelled)
                {
                    this._busyIndicator.IsBusy = false;
                    return;
                }

                if (e.Error != null)
                {
                    DatabaseFailure.Report("refresh recent projects and lessons", e.Error);
                    return;
                }

                if (e.Result is Tuple<List<DatabaseReference>, List<LessonReference>> result)
                {
                    this._recentProjects.Clear();
                    this._recentLessons.Clear();

                    List<DatabaseReference> databaseReferences = result.Item1;
                    List<LessonReference> lessonReferences = result.Item2;

                    foreach (DatabaseReference databaseReference in databaseReferences)
                        this.RecentProjects.Add(databaseReference);

                    foreach (LessonReference lessonReference in lessonReferences)
                        this.RecentLessons.Add(lessonReference);
                }
            }
            finally
            {
                this._busyIndicator.IsBusy = false;
            }
        }
        #endregion
        /// <summary>
        /// Content elements such as text runs are not Visuals, so their logical Parent is used;
        /// Visual and Visual3D elements climb through VisualTreeHelper, and anything else returns
        /// null, which ends the walk in the right-click handler.
        /// </summary>
        private DependencyObject? GetParentObject(DependencyObject? child)
        {
            if (child == null) return null;

            //handle content elements separately
            if (child is FrameworkContentElement contentElement)
                return contentElement.Parent;

            //also try searching for parent in framework elements (such as DockPanel, etc)
            if (child is Visual)
                return VisualTreeHelper.GetParent(child);
            else if (child is System.Windows.Media.Media3D.Visual3D)
                return VisualTreeHelper.GetParent(child);
            else
                return null;
        }
    }
}
