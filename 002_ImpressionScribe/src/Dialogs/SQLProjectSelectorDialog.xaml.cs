/*
 * Connects to a SQL connector database and lets the user pick one of the content databases it can
 * reach. When the window loads, a BackgroundWorker retries the connection saved in application
 * settings and fills Projects if it validates. The Connect button does the same with the values
 * typed in, and saves them as JSON once they validate. Choosing a list item sets DialogResult and
 * stores the item in StateData.Database, while ignoreChangeEvents mutes selection events during a
 * refill. Encryption and certificate trust are coupled so trust can only be on while encryption is
 * on.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.ExceptionServices;
using System.Windows;
using System.Windows.Controls;
using Impression.DB;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for SQLProjectSelectorDialog.xaml
    /// </summary>
    public partial class SQLProjectSelectorDialog : Window, INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// Both connection paths, manual and background, validate through this one instance.
        /// </summary>
        DatabaseValidator _dbValidator = new DatabaseValidator();
        bool ignoreChangeEvents = false;// Ignore selection changes while the projects list is being refilled
        string _dataSource = String.Empty;
        /// <summary>
        /// Default catalog used by Connect unless the user changes it; the constructor does not
        /// restore the saved catalog.
        /// </summary>
        string _catalog = "impressionConnector";
        string _username = String.Empty;
        bool _encryptConnection;
        bool _trustServerCertificate;
        List<SQLContentDatabase> _projects = new List<SQLContentDatabase>();
        #endregion
        public SQLProjectSelectorDialog()
        {
            InitializeComponent();
            this.DataContext = this;
            // Load our settings from last time
            ImpressionScribe.Properties.Settings settings = ImpressionScribe.Properties.Settings.Default;
            // Only the two encryption flags are restored into the dialog here; the background
            // loader reads the saved server, catalog and user straight from settings.
            SQLConnectionSettings connSettings = SQLConnectionSettings.FromJSON(settings.SQLConnectionSettings);
            // Order matters: the TrustServerCertificate setter ANDs with EncryptConnection, so
            // restoring trust first would turn a saved true into false whenever the encryption
            // flag was still false.
            EncryptConnection = connSettings.EncryptConnection;
            TrustServerCertificate = connSettings.TrustServerCertificate;
        }

        #region Database Properties
        /// <summary>
        /// Setter-only: the value lands in the field that OnConnectClick reads.
        /// </summary>
        public string DataSource { set { _dataSource = value; NotifyPropertyChanged("DataSource"); } }
        public string Catalog { get => _catalog; set { _catalog = value; NotifyPropertyChanged("Catalog"); } }
        public string Username { set { _username = value; NotifyPropertyChanged("Username"); } }
        public bool EncryptConnection
        {
            get => _encryptConnection;
            set
            {
                _encryptConnection = value;
                // Turning encryption off also forces trust off, and that setter raises its own
                // notification.
                if (!value)
                {
                    TrustServerCertificate = false;
                }
                NotifyPropertyChanged(nameof(EncryptConnection));
            }
        }
        public bool TrustServerCertificate
        {
            get => _trustServerCertificate;
            // Stores value AND EncryptConnection, so asking for true while encryption is off
            // stores false.
            set { _trustServerCertificate = EncryptConnection && value; NotifyPropertyChanged(nameof(TrustServerCertificate)); }
        }
        /// <summary>
        /// List&lt;T&gt; raises no change events, so code that refills it in place raises the
        /// Projects notification by hand.
        /// </summary>
        public List<SQLContentDatabase> Projects { get => _projects; set { _projects = value; NotifyPropertyChanged("Projects"); } }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
        #endregion
        #region Control Events

        private void OnConnectClick(object sender, EventArgs e)
        {
            
            
            try
            {
                // The password comes from the _password control at click time, because it has no
                // bound property.
                var newConnectorDatabase = new SQLConnectorDatabase(_dataSource, _catalog, _username, _password.Password, EncryptConnection, TrustServerCertificate);
                // Settings are saved only when validation passes, so a failed attempt leaves the
                // last working connection for the next load; any exception is shown in a message
                // box.
                if (_dbValidator.ValidateConnector(newConnectorDatabase))
                {
                    ImpressionScribe.Properties.Settings settings = ImpressionScribe.Properties.Settings.Default;
                    SQLConnectionSettings sqlSettings = new SQLConnectionSettings();
                    sqlSettings.DataSource = _dataSource;
                    sqlSettings.Catalog = _catalog;
                    sqlSettings.Username = _username;
                    sqlSettings.Password = _password.Password;
                    sqlSettings.EncryptConnection = EncryptConnection;
                    sqlSettings.TrustServerCertificate = TrustServerCertificate;
                    // Written as the JSON string that the constructor and the background loader
                    // parse back.
                    settings.SQLConnectionSettings = sqlSettings.ToJSON();
                    settings.Save();
                    // Define our connector database
                    ConnectorDatabase = newConnectorDatabase;
                    // Now populate the projects list
                    var connector = newConnectorDatabase;
                    ReadOnlyCollection<SQLContentDatabase> accessibleDatabases = connector.GetAccessibleContentDatabases();
                    // Clearing and refilling can change the list's selection; the flag makes
                    // OnProjectSelected ignore those changes instead of closing the dialog.
                    ignoreChangeEvents = true;
                    Projects.Clear();
                    Projects.AddRange(accessibleDatabases);
                    NotifyPropertyChanged("Projects");
                    ignoreChangeEvents = false;
                }

            }
            catch (Exception ex) { MessageBox.Show(ex.Message); }
        }

        /// <summary>
        /// Any selection change outside a refill ends the dialog with DialogResult true; if setting
        /// DialogResult throws, the error is shown and StateData.Database is still assigned.
        /// </summary>
        private void OnProjectSelected(object sender, RoutedEventArgs e)
        {
            if (ignoreChangeEvents)
            {
                return;
            }
            ListBox lbxSender = (ListBox)sender;
            try
            {
                DialogResult = true;
            }
            catch (Exception ex) { MessageBox.Show(ex.Message, " Error"); }
            // as gives null when the selected item is not a ContentDatabase.
            StateData.Database = lbxSender.SelectedItem as ContentDatabase;
        }

        /// <summary>
        /// On loaded we want to see if we can connect to the database used in the last session. If we can then we should
        /// return the available projects and show those
        /// </summary>
        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            // The connection attempt runs off the UI thread; RunWorkerCompleted is raised back on
            // the thread that started the worker, so the completion handler can update bound
            // properties.
            using (BackgroundWorker worker = new BackgroundWorker())
            {
                worker.DoWork += OnProjectLoaderWorkerDoWork;
                worker.RunWorkerCompleted += OnProjectLoaderWorkerComplete;
                worker.RunWorkerAsync();
            }
        }

        private void OnProjectLoaderWorkerDoWork(object sender, DoWorkEventArgs e)
        {
            // With no saved settings string the result stays null, and the dialog waits for a
            // manual connect.
            if (ImpressionScribe.Properties.Settings.Default.SQLConnectionSettings == null)
            {
                e.Result = null;
                return;
            }
            // Try and connect to the database from the last session and populate the projects list
            SQLConnectionSettings settings = SQLConnectionSettings.FromJSON(ImpressionScribe.Properties.Settings.Default.SQLConnectionSettings);
            if (settings != null)
            {
                // Uses the saved server, catalog, user and password, not the values in the dialog
                // fields.
                var connector = new SQLConnectorDatabase(settings.DataSource, settings.Catalog, settings.Username, settings.Password, settings.EncryptConnection, settings.TrustServerCertificate);
                if (_dbValidator.ValidateConnector(connector))
                {
                    var accessibleDatabases = connector.GetAccessibleContentDatabases();
                    // The completion handler casts back to exactly this Tuple type; any other
                    // shape would come out as null and no projects would show.
                    e.Result = Tuple.Create(connector, new List<SQLContentDatabase>(accessibleDatabases));
                }
                else
                {
                    // Connection failed
                    e.Result = null;
                }
            }
            else
            {
                // No saved settings
                e.Result = null;
            }
        }

        /// <summary>
        /// Set by both connection paths, so the caller can read the connector used once the dialog
        /// closes.
        /// </summary>
        public SQLConnectorDatabase ConnectorDatabase { get => _connectorDatabase; set { _connectorDatabase = value; NotifyPropertyChanged("ConnectorDatabase"); }
        }


        private void OnProjectLoaderWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            try
            {
                if (e.Cancelled)
                {
                    return;
                }
                if (e.Error != null)
                {
                    // Rethrows the worker's exception with its original stack, so the catch below
                    // reports it like any other failure.
                    ExceptionDispatchInfo.Capture(e.Error).Throw();
                }

                var result = e.Result as Tuple<SQLConnectorDatabase, List<SQLContentDatabase>>;
                // Null means no saved settings or failed validation; the list stays empty for a
                // manual connect.
                if (result == null)
                {
                    return;
                }

                var accessibleDatabases = result.Item2;
                ConnectorDatabase = result.Item1;
                ignoreChangeEvents = true;
                Projects.Clear();
                Projects.AddRange(accessibleDatabases);
                NotifyPropertyChanged("Projects");
            }
            catch (Exception ex)
            {
                // Failures go through DatabaseFailure.Report with a short description of what was
                // being attempted.
                DatabaseFailure.Report("list the available SQL projects", ex, true);
            }
            finally
            {
                // Runs even when the refill throws, so selection events are never left muted.
                ignoreChangeEvents = false;
            }

        }
        #endregion
        private SQLConnectorDatabase _connectorDatabase;
    }
}
