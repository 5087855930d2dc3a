/*
 * A WPF user control that connects to a SQL Server connector database, lists the content databases
 * reachable through it, and opens the one the user picks. Connecting and listing run on
 * BackgroundWorker threads: a Connect click uses the typed fields plus the password box, and
 * Refresh rebuilds the settings from the JSON saved in application settings. Opening a project
 * awaits a switch preparation, reads the project properties under a timeout, and offers a legacy
 * conversion when an "sbTypeSpecific" collection is present. It then runs
 * DatabaseInitializer.LoadDatabase on a worker, and only a successful load replaces StateData and
 * raises ProjectOpened. From the Load Project click until EndProjectOpen, _projectOpenPending, the
 * disabled main window and the busy indicator stay set.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.ExceptionServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Impression.DB;
using ImpressionScribe.Dialogs;
using Persistence = Impression.Persistence;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Interaction logic for SQLProjectSelector.xaml
    /// </summary>
    public partial class SQLProjectSelector : UserControl, INotifyPropertyChanged
    {
        private bool _encryptConnection;
        /// <summary>
        /// Holds true only while encryption is on, because the TrustServerCertificate setter ANDs
        /// the value with EncryptConnection.
        /// </summary>
        private bool _trustServerCertificate;
        private SQLConnectorDatabase? _connectorDatabase;
        /// <summary>
        /// The project chosen in OnLoadProjectRequest. The load worker reads it on a background
        /// thread, so it must be assigned before StartProjectDatabaseWorker runs.
        /// </summary>
        private SQLContentDatabase? _currentSelection = null;
        /// <summary>
        /// Only the Refresh worker is stored here, so CancelWorkers and the visibility and unload
        /// handlers can cancel only that one; the connect and project-load workers are not tracked.
        /// </summary>
        private BackgroundWorker? _currentWorker = null;
        /// <summary>
        /// The main window disabled while a project opens; EndProjectOpen restores it to the
        /// enabled state saved in _projectOpenWasEnabled.
        /// </summary>
        private Window? _projectOpenOwner;
        private bool _projectOpenWasEnabled;
        /// <summary>
        /// Set from the Load Project click until EndProjectOpen, and checked at the top of
        /// OnLoadProjectRequest to drop repeat clicks.
        /// </summary>
        private bool _projectOpenPending;
        /// <summary>
        /// Result of ProjectSwitchPreparation.PrepareAsync. Its AbandonedDatabase and
        /// AbandonedLesson are passed to LoadDatabase, and EndProjectOpen clears it.
        /// </summary>
        private ProjectSwitchPreparation? _switchPreparation;
        /// <summary>
        /// Set by StartProjectDatabaseWorker. The finally block in OnLoadProjectRequest reads it to
        /// decide whether it or the worker's completion handler calls EndProjectOpen.
        /// </summary>
        private bool _projectLoadWorkerStarted;
        /// <summary>
        /// These two flags snapshot the encryption options at Connect time, so the error guidance
        /// matches the attempt that failed and not later checkbox changes.
        /// </summary>
        private bool _lastConnectionAttemptEncrypted;
        private bool _lastConnectionAttemptTrustedServerCertificate;

        /// <summary>
        /// How long ReadProjectPropertiesAsync waits for the properties read before it throws
        /// TimeoutException; it is internal, so it can be shortened from inside the assembly.
        /// </summary>
        internal TimeSpan ProjectSettingsReadTimeout = TimeSpan.FromSeconds(15);

        /// <summary>
        /// Awaited by OnInitialDatabaseLoaderWorkerComplete after both successful and failed loads.
        /// Because it is a Func returning Task, invoking it with several subscribers returns only
        /// the last handler's task, and only that task is awaited.
        /// </summary>
        public event Func<object, DatabaseLoadStatusEventArgs, Task>? OpenSQLProjectRequest;
        /// <summary>
        /// Raised after EndProjectOpen, and only when the load result was Success.
        /// </summary>
        public event EventHandler? ProjectOpened;

        /// <summary>
        /// Carries the connect worker's output back to the UI thread. Settings travels with it so
        /// that only settings that actually connected get saved.
        /// </summary>
        private sealed class ConnectorConnectionResult
        {
            public SQLConnectorDatabase? Connector { get; set; }

            public ReadOnlyCollection<SQLContentDatabase>? Projects { get; set; }

            public SQLConnectionSettings? Settings { get; set; }
        }

        /// <summary>
        /// Shared by the connect worker and the refresh worker.
        /// </summary>
        private DatabaseValidator _dbValidator = new DatabaseValidator();
        /// <summary>
        /// Written on worker threads by the stage-complete handler and the connect worker's catch,
        /// then read on the UI thread by the connect completion. Each Connect click resets it.
        /// </summary>
        private string _lastConnectionErrorMessage = string.Empty;

        /// <summary>
        /// Raised with null event args after either a Connect or a Refresh succeeds.
        /// </summary>
        public event EventHandler? ConnectorDataBaseConnected;

        public SQLProjectSelector()
        {
            InitializeComponent();
            // Points XAML bindings at this control's own properties, so their setters'
            // PropertyChanged events update the view.
            DataContext = this;
        }

        public string DataSource
        {
            get { return _dataSource; }
            set { _dataSource = value; NotifyPropertyChanged(nameof(DataSource)); }
        }
        private string _dataSource = string.Empty;

        public string Catalog
        {
            get { return _catalog; }
            set { _catalog = value; NotifyPropertyChanged(nameof(Catalog)); }
        }
        /// <summary>
        /// Default connector catalog, used until saved settings or the user replace it.
        /// </summary>
        private string _catalog = "impressionConnector";

        public string Username
        {
            get { return _username; }
            set { _username = value; NotifyPropertyChanged(nameof(Username)); }
        }
        private string _username = string.Empty;

        public bool EncryptConnection
        {
            get { return _encryptConnection; }
            set
            {
                // Clearing TrustServerCertificate below raises that property's change event before
                // EncryptConnection's own.
                _encryptConnection = value;
                // Trusting the server certificate only applies to an
                // encrypted connection.
                if (!value) TrustServerCertificate = false;
                NotifyPropertyChanged(nameof(EncryptConnection));
            }
        }

        public bool TrustServerCertificate
        {
            get { return _trustServerCertificate; }
            // Example: with EncryptConnection false, setting this to true stores false. Code that
            // loads settings must assign EncryptConnection first, or a saved true would be lost.
            set { _trustServerCertificate = EncryptConnection && value; NotifyPropertyChanged(nameof(TrustServerCertificate)); }
        }

        /// <summary>
        /// Change notification fires only when the list is replaced, so the completion handlers
        /// assign a new list rather than modifying this one.
        /// </summary>
        public List<SQLContentDatabase> Projects
        {
            get { return _projects; }
            set { _projects = value; NotifyPropertyChanged(nameof(Projects)); }
        }
        private List<SQLContentDatabase> _projects = new List<SQLContentDatabase>();

        public SQLConnectorDatabase? ConnectorDatabase
        {
            get { return _connectorDatabase; }
            set { _connectorDatabase = value; NotifyPropertyChanged(nameof(ConnectorDatabase)); }
        }

        public string StatusMessage
        {
            get { return _statusMessage; }
            set { _statusMessage = value; NotifyPropertyChanged(nameof(StatusMessage)); }
        }

        private string _statusMessage = string.Empty;

        /// <summary>
        /// Occurs when a property value changes.
        /// </summary>
        public event PropertyChangedEventHandler? PropertyChanged;
        /// <summary>
        /// Raises PropertyChanged
        /// </summary>
        /// <param name="info">The name of the property that changed.</param>
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Shows the busy indicator and runs the project loader from the saved settings.
        /// OnProjectLoaderWorkerComplete clears the indicator and applies the result.
        /// </summary>
        public void Refresh()
        {
            _busyIndicator.IsBusy = true;
            using (BackgroundWorker worker = new BackgroundWorker())
            {
                // Stored so CancelWorkers and the visibility and unload handlers can request
                // cancellation of this run.
                _currentWorker = worker;
                worker.WorkerSupportsCancellation = true;
                worker.WorkerReportsProgress = true;
                worker.DoWork += OnProjectLoaderWorkerDoWork;
                worker.RunWorkerCompleted += OnProjectLoaderWorkerComplete;
                worker.RunWorkerAsync();
            }
        }

        /// <summary>
        /// Only requests cancellation of the Refresh worker. The loader checks CancellationPending
        /// only after validation has finished, and its completion then sees Cancelled and clears
        /// the busy indicator.
        /// </summary>
        public void CancelWorkers()
        {
            _currentWorker?.CancelAsync();
        }

        private void OnConnectClick(object sender, EventArgs e)
        {
            _busyIndicator.IsBusy = true;
            // The password is read directly from the PasswordBox, while the other values come from
            // the bound backing fields.
            var settings = new SQLConnectionSettings
            {
                DataSource = _dataSource,
                Catalog = _catalog,
                Username = _username,
                Password = _password.Password,
                EncryptConnection = EncryptConnection,
                TrustServerCertificate = TrustServerCertificate
            };
            // Cleared so an error text left by an earlier attempt is not shown for this one.
            _lastConnectionErrorMessage = string.Empty;
            _lastConnectionAttemptEncrypted = settings.EncryptConnection;
            _lastConnectionAttemptTrustedServerCertificate =
                settings.TrustServerCertificate;

            using (BackgroundWorker worker = new BackgroundWorker())
            {
                worker.DoWork += OnConnectToConnectorWorkerDoWork;
                worker.RunWorkerCompleted += OnConnectToConnectorWorkerComplete;
                // The settings travel as the worker argument; OnConnectToConnectorWorkerDoWork
                // reads them back from e.Argument.
                worker.RunWorkerAsync(settings);
            }
        }

        private void OnRefreshClick(object sender, RoutedEventArgs e)
        {
            Refresh();
        }

        /// <summary>
        /// Refreshes only when saved settings exist and have a data source, catalog and username.
        /// Otherwise it returns with the fields unchanged. The password is not checked here, but
        /// the loader worker needs it.
        /// </summary>
        private void OnUserControlLoaded(object sender, RoutedEventArgs e)
        {
            if (this.IsVisible)
            {
                if (Properties.Settings.Default.SQLConnectionSettings != null)
                {
                    SQLConnectionSettings? settings = SQLConnectionSettings.FromJSON(Properties.Settings.Default.SQLConnectionSettings);

                    if (settings != null)
                    {
                        if (string.IsNullOrWhiteSpace(settings.DataSource) ||
                            string.IsNullOrWhiteSpace(settings.Catalog) ||
                            string.IsNullOrWhiteSpace(settings.Username))
                        { return; }

                        DataSource = settings.DataSource;
                        Catalog = settings.Catalog;
                        Username = settings.Username;
                        // Assigned before TrustServerCertificate, whose setter drops a true value
                        // while encryption is off.
                        EncryptConnection = settings.EncryptConnection;
                        TrustServerCertificate = settings.TrustServerCertificate;
                    }
                    else { return; }
                }
                else { return; }

                Refresh();
            }
            else
            {
                // Being loaded while hidden cancels any running refresh rather than starting one.
                _currentWorker?.CancelAsync();
            }
        }

        private void OnUserControlUnloaded(object sender, RoutedEventArgs e)
        {
            _currentWorker?.CancelAsync();
        }

        /// <summary>
        /// When the control becomes visible, the fields are refilled from the saved settings, with
        /// no blank checks and no refresh. When it is hidden, the refresh worker is asked to
        /// cancel.
        /// </summary>
        private void OnUserControlVisiblityChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (this.IsVisible)
            {
                if (Properties.Settings.Default.SQLConnectionSettings != null)
                {
                    SQLConnectionSettings? settings = SQLConnectionSettings.FromJSON(Properties.Settings.Default.SQLConnectionSettings);

                    if (settings != null)
                    {
                        DataSource = settings.DataSource;
                        Catalog = settings.Catalog;
                        Username = settings.Username;
                        EncryptConnection = settings.EncryptConnection;
                        TrustServerCertificate = settings.TrustServerCertificate;
                    }
                }
            }
            else
            {
                _currentWorker?.CancelAsync();
            }
        }

        /// <summary>
        /// Async void handler for Load Project. It prepares the switch, reads the project
        /// properties, handles legacy data if present, and hands off to the load worker.
        /// </summary>
        private async void OnLoadProjectRequest(object sender, RoutedEventArgs e)
        {
            // The project is opened only by an explicit Load Project action.
            // A second activation while preparation or the handoff is in flight
            // would race two StateData replacements.
            if (_projectOpenPending) return;

            object? selection = _projectSelector.SelectedItem;

            // Anything other than a SQLContentDatabase, including no selection, shows an error box
            // without setting any pending state.
            if (selection is SQLContentDatabase db)
            {
                // All pending state is set before the first await, so a second click during an
                // await sees _projectOpenPending and returns.
                _projectOpenPending = true;
                _projectLoadWorkerStarted = false;
                _projectOpenOwner = Application.Current.MainWindow;
                // The prior enabled state is saved so EndProjectOpen restores it rather than
                // forcing the window on.
                _projectOpenWasEnabled = _projectOpenOwner.IsEnabled;
                _projectOpenOwner.IsEnabled = false;
                _busyIndicator.IsBusy = true;
                StatusMessage = "Opening SQL project...";
                // Every return inside, including cancel, failure and a null preparation, passes
                // through the finally block below.
                try
                {
                _currentSelection = db;
            // Tells the catch block whether to use the conversion-failure cleanup or the generic
            // database report.
            bool converting = false;
            try
            {
                // The callback lets the preparation show its progress in StatusMessage. A null
                // result ends the open with no message from this method.
                _switchPreparation = await ProjectSwitchPreparation.PrepareAsync(
                    message => StatusMessage = message);
                if (_switchPreparation is null) return;

                // Check if legacy data structures are present
                Persistence.PersistedPropertiesCollection settings =
                    await ReadProjectPropertiesAsync(db);
                // With null as the fallback, a non-null result is treated as the marker for legacy
                // data structures.
                if (settings.GetPPC("sbTypeSpecific", null) != null)
                {
                    // Import the old properties and detokenizer
                    Persistence.PersistedPropertiesCollection generalSettings =
                        settings.GetPPC("General", new Persistence.PersistedPropertiesCollection("properties"));
                    Impression.Components.Detokenizer detokenizer = new Impression.Components.Detokenizer(db);

                    // Show this user message dialog, which gives the user the option to cancel or to upgrade now.
                    LegacyConversionDialog legacyConversionDialog = new LegacyConversionDialog(Application.Current.MainWindow, null);
                    legacyConversionDialog.ShowDialog();
                    switch (legacyConversionDialog.Choice)
                    {
                        // CANCEL:  Clean up and return
                        case LegacyConversionDialog.Choices.Cancel:
                            db = null;
                            // The finally block then ends the open, and StateData still refers to
                            // the previous project.
                            return; // Return without opening any database to show 'select project screen'

                        // DONT CONVERT:  Open up the project with legacy data structures intact
                        case LegacyConversionDialog.Choices.OpenWithoutConverting:
                            // The worker loads _currentSelection, which already holds db.
                            StartProjectDatabaseWorker();
                            return;

                        // DEFAULT:  Convert the legacy data structures, then open the project
                        default:
                            // Set before the wizard runs, so any exception from here on takes the
                            // conversion branch of the catch.
                            converting = true;
                            List<ConvertedStoryboardInfo> convertedStoryboards = new List<ConvertedStoryboardInfo>();

                            // Start the conversion
                            ProjectConversionWizard converter = new ProjectConversionWizard(db);
                            converter.ShowDialog();
                            // A null or false DialogResult falls through to the failure cleanup
                            // below.
                            if (converter.DialogResult != null)
                            {
                                // If conversion was successful, update the project properties and save them
                                if ((bool)converter.DialogResult)
                                {
                                    // Re-read from the database after the wizard ran, rather than
                                    // reusing the copy read before conversion.
                                    settings = db.Course.GetProjectProperties();
                                    List<ConvertedStoryboardInfo> cSBInfos = new List<ConvertedStoryboardInfo>(converter.ConvertedStoryboards);

                                    // Creates the "templates" collection if it is absent, so the
                                    // layouts below have somewhere to go.
                                    if (settings.Contains("templates") == false)
                                        settings.SetPPC("templates", new Persistence.PersistedPropertiesCollection("templates"));
                                    Persistence.PersistedPropertiesCollection templates = settings.GetPPC("templates", new Persistence.PersistedPropertiesCollection("Templates"));

                                    // Add layouts and converted scripts
                                    foreach (ConvertedStoryboardInfo ci in cSBInfos)
                                    {
                                        // Save layout to PPC
                                        string layout = System.Text.RegularExpressions.Regex.Replace(ci.Layout, @"\t|\n|\r", "");
                                        try { layout = System.Xml.Linq.XElement.Parse(layout).ToString(System.Xml.Linq.SaveOptions.DisableFormatting); }
                                        catch (Exception ex) { Console.WriteLine($"Could not parse layout XML.  Data will be saved with some formatting.\n\nError: {ex.Message}"); }

                                        // Each layout is registered with LayoutManager and also
                                        // stored under templates/<name>/Layout in the project
                                        // properties.
                                        LayoutManager.AddLayout(new Impression.Editors.DataEditors.LayoutDefinition(ci.Name, layout));

                                        // A collection named after the storyboard is set first,
                                        // then its Layout string is written through GetPPC.
                                        templates.SetPPC(ci.Name, new Persistence.PersistedPropertiesCollection(ci.Name));
                                        templates.GetPPC(ci.Name, new Persistence.PersistedPropertiesCollection(ci.Name)).SetString("Layout", layout);
                                    }

                                    // Save the database's properties
                                    db.Course.SaveProjectProperties(settings);

                                    // Runs only after the converted properties have been saved.
                                    StartProjectDatabaseWorker();
                                    return;
                                }
                            }

                            // If the conversion failed, cancel the operation
                            DatabaseInitializer.referenceManager.Remove(db);
                            // After db is removed from the reference manager, the
                            // most-recently-used list in settings is rewritten from it.
                            Properties.Settings.Default.MostRecentlyUsedData = DatabaseInitializer.referenceManager.ToJsonString();

                            // Failed distinguishes a wizard failure from a user cancel during
                            // processing, which gets the information box below.
                            if (converter.Failed)
                            {
                                MessageBox.Show(converter.FailureMessage("Restore the database from your backup before trying again."), "Conversion Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                            }
                            else
                            {
                                MessageBox.Show($"The conversion was canceled during processing.  The database may have been modified.  Restore the database from your backup before trying again.", "Conversion Canceled", MessageBoxButton.OK, MessageBoxImage.Information);
                            }

                            return; // Return without opening any database to show 'select project screen'
                    }
                }
            }
            catch (Exception ex)
            {
                // Once conversion has started, the project is dropped from the recent list and a
                // partial-conversion warning is shown. Other errors, such as the properties-read
                // timeout, go to DatabaseFailure.Report.
                if (converting)
                {
                    DatabaseInitializer.referenceManager.Remove(db);
                    Properties.Settings.Default.MostRecentlyUsedData = DatabaseInitializer.referenceManager.ToJsonString();

                    MessageBox.Show($"Error during Conversion.\n\nError: {ex.Message}\n\nThe database may be partly converted, so Scribe will not open the project.  Restore the database from your backup before trying again.", "Conversion Failed", MessageBoxButton.OK, MessageBoxImage.Error);
                }
                else
                {
                    DatabaseFailure.Report("open the SQL project", ex);
                }

                return; // Return without opening any database to show 'select project screen'
            }

            // Projects without legacy data go straight to the load worker.
            StartProjectDatabaseWorker();
                }
                finally
                {
                    // Once the worker has started, OnInitialDatabaseLoaderWorkerComplete owns the
                    // call to EndProjectOpen. Calling it here as well would re-enable the window
                    // while the load is still running.
                    if (!_projectLoadWorkerStarted) EndProjectOpen();
                }
            }
            else
            {
                // Reached when the selection is not a SQLContentDatabase.
                MessageBox.Show(Application.Current.MainWindow, $"Project load failed.\n\nError: Unknown", "Project load Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        /// <summary>
        /// Runs LoadDatabase on a worker. Its completion is raised on the UI thread, and this
        /// method also runs there, so _projectLoadWorkerStarted is set before the completion can
        /// run.
        /// </summary>
        private void StartProjectDatabaseWorker()
        {
            using (BackgroundWorker worker = new BackgroundWorker())
            {
                worker.DoWork += OnInitialDatabaseLoaderWorkerDoWork;
                worker.RunWorkerCompleted += OnInitialDatabaseLoaderWorkerComplete;
                worker.RunWorkerAsync();
                _projectLoadWorkerStarted = true;
            }
        }

        /// <summary>
        /// Runs GetProjectProperties on the thread pool and races it against a delay of
        /// ProjectSettingsReadTimeout. Example: with the 15-second default and a 20-second read,
        /// the delay finishes first and TimeoutException is thrown while the read keeps running.
        /// </summary>
        private async Task<Persistence.PersistedPropertiesCollection> ReadProjectPropertiesAsync(
            SQLContentDatabase database)
        {
            var read = Task.Run(database.Course.GetProjectProperties);
            if (await Task.WhenAny(read, Task.Delay(ProjectSettingsReadTimeout)) != read)
            {
                // A read that later faults is reported through the continuation, which also
                // observes its exception. The third argument passed to Report is false.
                _ = read.ContinueWith(task => DatabaseFailure.Report(
                        "read SQL project settings",
                        task.Exception,
                        false),
                    TaskContinuationOptions.OnlyOnFaulted);
                throw new TimeoutException(
                    "SQL Server did not respond while opening the project. The current project has not been changed. " +
                    "Check the connection and try again.");
            }

            // If the read faulted before the timeout, awaiting it rethrows the original exception
            // rather than an AggregateException.
            return await read;
        }

        /// <summary>
        /// Runs on the UI thread from either the click handler's finally block or the load worker's
        /// completion, and restores the owner window's saved enabled state.
        /// </summary>
        private void EndProjectOpen()
        {
            // Finish either ownership handoff or a preflight failure. The flag
            // is cleared on the UI thread because it guards UI commands.
            _projectOpenPending = false;
            _switchPreparation = null;
            _busyIndicator.IsBusy = false;
            if (_projectOpenOwner != null)
                _projectOpenOwner.IsEnabled = _projectOpenWasEnabled;
            _projectOpenOwner = null;
        }

        private void ConnectorDB_ValidationComplete(object sender, ValidationCompleteEventArgs e)
        {
            // Success maps to "Success", otherwise Cancelled maps to "Cancelled", and anything
            // else is "Failed".
            string result = e.Success == true ? "Success" : (e.Cancelled == true ? "Cancelled" : "Failed");
            StatusMessage = "Database validation: " + result;

            ((SQLConnectorDatabase)sender).ValidationStageBegin -= ConnectorDB_ValidationStageBegin;
            ((SQLConnectorDatabase)sender).ValidationStageComplete -= ConnectorDB_ValidationStageComplete;
            ((SQLConnectorDatabase)sender).ValidationComplete -= ConnectorDB_ValidationComplete;
        }

        /// <summary>
        /// Each stage with a non-blank exception message overwrites the stored error, so the last
        /// such stage wins. Example: description "Open connection" with message "Login failed"
        /// stores "Open connection: Login failed", but the status shows only "Login failed".
        /// </summary>
        private void ConnectorDB_ValidationStageComplete(object sender, ValidationStageCompleteEventArgs e)
        {
            // A null exception becomes an empty string here, so stages without an exception are
            // skipped.
            if (!string.IsNullOrWhiteSpace(e.Exception?.Message ?? ""))
            {
                _lastConnectionErrorMessage = string.IsNullOrWhiteSpace(e.Description)
                    ? e.Exception!.Message
                    : $"{e.Description}: {e.Exception!.Message}";
                StatusMessage = e.Exception!.Message;
            }
        }

        private void ConnectorDB_ValidationStageBegin(object sender, ValidationStageBeginEventArgs e)
        {
            // Blank descriptions leave the previous status in place.
            if (!string.IsNullOrWhiteSpace(e.Description))
            {
                StatusMessage = e.Description;
            }
        }

        /// <summary>
        /// Every exception is caught here and turned into a null result plus a stored message, so
        /// the completion shows it through the failure dialog.
        /// </summary>
        private void OnConnectToConnectorWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            try
            {
                SQLConnectionSettings? settings = e.Argument as SQLConnectionSettings;
                if (settings == null) throw new InvalidOperationException("SQL Server connection settings were not provided.");

                // Validate the connector database
                SQLConnectorDatabase connector =
                    new SQLConnectorDatabase(
                        settings.DataSource,
                        settings.Catalog,
                        settings.Username,
                        settings.Password,
                        settings.EncryptConnection,
                        settings.TrustServerCertificate);

                // The handlers are attached before validation so stage progress and error text
                // reach StatusMessage and _lastConnectionErrorMessage.
                // ConnectorDB_ValidationComplete detaches them again.
                connector.ValidationStageBegin += ConnectorDB_ValidationStageBegin;
                connector.ValidationStageComplete += ConnectorDB_ValidationStageComplete;
                connector.ValidationComplete += ConnectorDB_ValidationComplete;

                bool isValid = _dbValidator.ValidateConnector(connector);
                if (isValid)
                {
                    // The project list is fetched only after validation passes, still on the
                    // worker thread.
                    ReadOnlyCollection<SQLContentDatabase> projects =
                        connector.GetAccessibleContentDatabases();
                    e.Result = new ConnectorConnectionResult
                    {
                        Connector = connector,
                        Projects = projects,
                        Settings = settings
                    };
                }
                else
                {
                    // A null result sends the completion to the failure dialog.
                    e.Result = null;
                }

                // Checks the worker's own CancellationPending through sender.
                if (sender is BackgroundWorker worker && worker.CancellationPending) e.Cancel = true;
            }
            catch (Exception ex)
            {
                _lastConnectionErrorMessage = ex.Message;
                e.Result = null;
            }
        }

        private void OnConnectToConnectorWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            // A cancelled connect only clears the busy indicator and shows no message.
            if (e.Cancelled)
            {
                _busyIndicator.IsBusy = false;
                return;
            }

            if (e.Error != null) _lastConnectionErrorMessage = e.Error.Message;

            if (e.Result is ConnectorConnectionResult result)
            {
                // Settings are persisted only after a successful connection, so a failed attempt
                // never overwrites the saved settings.
                Properties.Settings.Default.SQLConnectionSettings = result.Settings!.ToJSON();
                Properties.Settings.Default.Save();

                ConnectorDatabase = result.Connector;
                // A new list is assigned so Projects raises its change notification.
                Projects = new List<SQLContentDatabase>(result.Projects!);

                // Let observers know we have connected
                ConnectorDataBaseConnected?.Invoke(this, null);
            }
            else
            {
                // On failure the connector and project list are cleared before the dialog opens.
                ConnectorDatabase = null;
                Projects = new List<SQLContentDatabase>();

                // Show error dialog
                string message = string.IsNullOrWhiteSpace(_lastConnectionErrorMessage)
                    ? "Connector database not found."
                    : _lastConnectionErrorMessage;

                // For an encrypted connection, add the administrator action
                // that matches whether the server certificate was trusted.
                if (_lastConnectionAttemptEncrypted)
                {
                    // Example: encrypted and not trusted gives the certificate guidance, encrypted
                    // and trusted gives the server-support guidance, and an unencrypted attempt
                    // shows the message alone.
                    string guidance = _lastConnectionAttemptTrustedServerCertificate
                        ? "The server must support an encrypted SQL Server connection. Contact your database administrator if the error continues."
                        : "The SQL Server certificate must be valid and trusted by this computer. " +
                          "If your administrator intentionally uses a self-signed certificate, they may direct you " +
                          "to select 'Trust server certificate'.";
                    message = $"The encrypted SQL Server connection failed.\n\n{message}\n\n{guidance}";
                }

                MessageBox.Show(Application.Current.MainWindow, message, "Database Connection Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

            _busyIndicator.IsBusy = false;
        }

        /// <summary>
        /// Rebuilds the connection from the saved JSON and requires catalog, username, password and
        /// data source all non-empty. Any missing value gives a silent null result. Exceptions are
        /// wrapped and reach the completion through e.Error.
        /// </summary>
        private void OnProjectLoaderWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            try
            {
                string? settingsString = Properties.Settings.Default.SQLConnectionSettings;
                if (string.IsNullOrWhiteSpace(settingsString)) { e.Result = null; }
                // Still runs when the saved string is blank, and relies on FromJSON returning null
                // for it to reach the null branch below.
                SQLConnectionSettings? connectorSettings = SQLConnectionSettings.FromJSON(settingsString);

                // Validate the connection
                if (connectorSettings != null)
                {
                    if (string.IsNullOrEmpty(connectorSettings.Catalog) ||
                        string.IsNullOrEmpty(connectorSettings.Username) ||
                        string.IsNullOrEmpty(connectorSettings.Password) ||
                        string.IsNullOrEmpty(connectorSettings.DataSource))
                    {
                        // Validation Error
                        e.Result = null;
                    }
                    else
                    {
                        // Validate the connector database
                        SQLConnectorDatabase connector =
                            new SQLConnectorDatabase(
                                connectorSettings.DataSource,
                                connectorSettings.Catalog,
                                connectorSettings.Username,
                                connectorSettings.Password,
                                connectorSettings.EncryptConnection,
                                connectorSettings.TrustServerCertificate);

                        connector.ValidationStageBegin += ConnectorDB_ValidationStageBegin;
                        connector.ValidationStageComplete += ConnectorDB_ValidationStageComplete;
                        connector.ValidationComplete += ConnectorDB_ValidationComplete;

                        bool isValid = _dbValidator.ValidateConnector(connector);
                        if (isValid)
                        {
                            // Successful
                            e.Result = Tuple.Create(connector, new List<SQLContentDatabase>(connector.GetAccessibleContentDatabases()));
                        }
                        else
                        {
                            // Validation error
                            e.Result = null;
                        }
                    }
                }
                else
                {
                    // Validation Error
                    e.Result = null;
                }

                // Checks the stored Refresh worker rather than sender.
                if (_currentWorker != null && _currentWorker.CancellationPending) e.Cancel = true;
            }
            catch (Exception ex)
            {
                throw new InvalidOperationException("Could not load SQL projects.", ex);
            }
        }

        /// <summary>
        /// Handles a Refresh result: errors are rethrown into the catch, a cancelled run only
        /// clears the busy indicator, a tuple result installs the connector and projects, and
        /// anything else clears the connector.
        /// </summary>
        private void OnProjectLoaderWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (e.Error != null)
                {
                    // Rethrown with its original stack, so the catch below reports it through
                    // DatabaseFailure.Report. Errors are checked before cancellation.
                    ExceptionDispatchInfo.Capture(e.Error).Throw();
                }

                if (e.Cancelled)
                {
                    _busyIndicator.IsBusy = false;
                    return;
                }

                if (e.Result is Tuple<SQLConnectorDatabase, List<SQLContentDatabase>> result)
                {
                    ConnectorDatabase = result.Item1;
                    Projects = result.Item2;

                    // Let observers know we have connected
                    ConnectorDataBaseConnected?.Invoke(this, null);
                }
                else
                {
                    // Projects keeps its previous list here; only the connector is cleared.
                    ConnectorDatabase = null;

                    SQLConnectionSettings? connectorSettings = SQLConnectionSettings.FromJSON(Properties.Settings.Default.SQLConnectionSettings);
                    // The dialog appears only when the saved settings were complete, so validation
                    // actually ran and failed. Incomplete settings fail silently.
                    if (connectorSettings != null && !string.IsNullOrEmpty(connectorSettings.Catalog) && !string.IsNullOrEmpty(connectorSettings.Username) && !string.IsNullOrEmpty(connectorSettings.Password) && !string.IsNullOrEmpty(connectorSettings.DataSource))
                    {
                        MessageBox.Show(Application.Current.MainWindow, "Connector database not found.", "Database Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }

                _busyIndicator.IsBusy = false;
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("list the available SQL projects", ex);
            }
            finally
            {
                // Clears the busy indicator even after a reported failure.
                _busyIndicator.IsBusy = false;
            }
        }

        /// <summary>
        /// Loads the selected project on the worker thread. A null selection returns a Failed
        /// result carrying DatabaseInitializer's status message.
        /// </summary>
        private void OnInitialDatabaseLoaderWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            // Start Connection
            SQLContentDatabase? db = _currentSelection;

            if (db == null)
            {
                // When the last loading task reads "Connector database not found.", that text
                // becomes the status carried in the Failed result.
                if (Impression.Components.LoadingInfo.Tasks.Last() == "Connector database not found.")
                {
                    DatabaseInitializer.SetStatusMessage("Connector database not found.");
                }

                e.Result = new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Failed, DatabaseInitializer.StatusMessage, null);

                return;
            }

            // With no preparation, both abandoned values are null through the null-conditional
            // access.
            DatabaseLoadResults result = DatabaseInitializer.LoadDatabase(
                db,
                _switchPreparation?.AbandonedDatabase,
                _switchPreparation?.AbandonedLesson);

            e.Result = new DatabaseLoadStatusEventArgs(result, DatabaseInitializer.StatusMessage, db);
        }

        /// <summary>
        /// Async void completion of the load worker. It activates the new state on success, lets
        /// observers handle the result, and always ends the open in the finally block.
        /// </summary>
        private async void OnInitialDatabaseLoaderWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            bool projectOpened = false;
            try
            {
                // A cancelled load still reaches the finally block, so the open is ended.
                if (e.Cancelled) return;

                // RunWorkerCompletedEventArgs carries any background exception
                // in Error. Rethrowing here sends it into the shared
                // database-failure path.
                if (e.Error != null)
                {
                    ExceptionDispatchInfo.Capture(e.Error).Throw();
                }

                if (e.Result is DatabaseLoadStatusEventArgs)
                {
                    DatabaseLoadStatusEventArgs args = (DatabaseLoadStatusEventArgs)e.Result;

                    if (args.Result == DatabaseLoadResults.Success)
                    {
                        // On success only, activate the new state.
                        // On failure, StateData still points at the previous
                        // project context.
                        Persistence.PersistedPropertiesCollection? projectProperties =
                            args.ProjectProperties;
                        // A Success without properties is treated as an error. The catch reports
                        // it, and projectOpened stays false.
                        if (projectProperties == null)
                        {
                            throw new InvalidOperationException(
                                "The SQL project settings were not loaded.");
                        }

                        // StateData changes only on this path, so a failed load leaves the
                        // previous project active.
                        StateData.Database = args.Database;
                        StateData.ProjectProps = projectProperties;
                    }

                    // Allow observers to open the project or run validation.
                    if (OpenSQLProjectRequest != null) await OpenSQLProjectRequest(this, (DatabaseLoadStatusEventArgs)e.Result);
                    // Computed after the handler returns, so an exception thrown by the handler
                    // leaves projectOpened false.
                    projectOpened = ((DatabaseLoadStatusEventArgs)e.Result).Result ==
                        DatabaseLoadResults.Success;
                }
                else
                {
                    // Unknown result
                    if (OpenSQLProjectRequest != null) await OpenSQLProjectRequest(this, new DatabaseLoadStatusEventArgs(DatabaseLoadResults.Failed, "The project load returned no result.", null));
                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("load the project", ex);
            }
            finally
            {
                // EndProjectOpen runs before ProjectOpened, so that event's handlers see the
                // window restored and no open pending.
                EndProjectOpen();
                if (projectOpened) ProjectOpened?.Invoke(this, EventArgs.Empty);
            }
        }
    }
}
