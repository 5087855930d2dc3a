/*
 * Backs a WPF dialog that edits the list of connect applications kept in the project properties.
 * The constructor clones the project property collection and makes sure a General/Connect section
 * with an Apps child collection exists. It then turns each stored app element into a
 * ConnectApplication row in Applications. Field edits on a row (through its DataChanged event) and
 * any add, remove or move in the collection set HasChanges. Save clears the stored Apps elements,
 * writes one element per row in list order, and passes the collection to the course database and
 * to ProjectProperties; closing while HasChanges is set prompts first.
 */
#nullable disable

using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Data;
using System.Data.SqlTypes;


using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
    public partial class ConnectApplicationManager : Window, INotifyPropertyChanged
    {
        #region Classes

        /// <summary>
        /// One editable row of the dialog. Every property setter raises DataChanged, even when the
        /// new value equals the old one, and the dialog listens to that event to set HasChanges.
        /// The class has no INotifyPropertyChanged, so the dialog re-raises SelectedApplication to
        /// refresh its bindings.
        /// </summary>
        public class ConnectApplication
        {
            /// <summary>
            /// The constructor assigns through the properties, so DataChanged fires here too, but
            /// no handler is attached yet; the dialog subscribes only after construction and after
            /// IconFilename is set.
            /// </summary>
            public ConnectApplication(string caption, string filename, string id, int type, int showWhen, bool keepOpen = false, bool adminOnly = false)
            {
                Caption = caption;
                Filename = filename;
                ID = id;
                Type = type;
                ShowWhen = showWhen;
                KeepOpen = keepOpen;
                AdminOnly = adminOnly;
            }

            #region Public Properties

            public event EventHandler DataChanged;

            protected string _caption = string.Empty;
            public string Caption
            {
                get { return _caption; }
                set { _caption = value; NotifyDataChanged(); }
            }

            protected string _filename = string.Empty;
            public string Filename
            {
                get { return _filename; }
                set { _filename = value; NotifyDataChanged(); }
            }

            protected string _iconFilename = string.Empty;
            public string IconFilename
            {
                get { return _iconFilename; }
                set { _iconFilename = value; NotifyDataChanged(); }
            }

            protected string _id = string.Empty;
            public string ID
            {
                get { return _id; }
                set { _id = value; NotifyDataChanged(); }
            }

            /// <summary>
            /// The default of 1 for Type and ShowWhen matches the fallback the dialog uses when it
            /// reads or creates rows.
            /// </summary>
            protected int _type = 1;
            public int Type
            {
                get { return _type; }
                set { _type = value; NotifyDataChanged(); }
            }

            protected int _showWhen = 1;
            public int ShowWhen
            {
                get { return _showWhen; }
                set { _showWhen = value; NotifyDataChanged(); }
            }

            protected bool _keepOpen = false;
            public bool KeepOpen
            {
                get { return _keepOpen; }
                set { _keepOpen = value; NotifyDataChanged(); }
            }

            protected bool _adminOnly = false;
            public bool AdminOnly
            {
                get { return _adminOnly; }
                set { _adminOnly = value; NotifyDataChanged(); }
            }

            #endregion Public Properties

            #region Protected Methods

            protected void NotifyDataChanged()
            {
                DataChanged?.Invoke(this, EventArgs.Empty);
            }

            #endregion Protected Methods
        }

        #endregion Classes

        #region Member Variables

        /// <summary>
        /// All three start as empty placeholders; the constructor replaces them unless
        /// StateData.Database is null.
        /// </summary>
        protected PersistedPropertiesCollection _projectProps = new PersistedPropertiesCollection("properties");
        protected PersistedPropertiesCollection _generalProps = new PersistedPropertiesCollection("properties");
        protected PersistedPropertiesCollection _connectProps = new PersistedPropertiesCollection("properties");

        protected ObservableCollection<ConnectApplication> _applications = new ObservableCollection<ConnectApplication>();
        protected ConnectApplication _selectedApplication = null;

        protected bool _canMoveUp = false;
        protected bool _canMoveDown = false;

        /// <summary>
        /// Set by row or collection changes and cleared only by a successful Save; OnWindowClosing
        /// prompts while it is true.
        /// </summary>
        protected bool _hasChanges = false;

        #endregion Member Variables

        #region Constructors

        public ConnectApplicationManager()
        {
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            // CenterOwner takes effect only with an Owner set, so the dialog centers over the
            // application's main window.
            this.Owner = Application.Current.MainWindow;

            InitializeComponent();
            // Bindings in the XAML resolve against the dialog's own properties, such as
            // Applications, SelectedApplication and the CanMove flags.
            DataContext = this;

            // With no database the dialog opens with an empty list and placeholder collections,
            // and no collection handler is attached.
            if (StateData.Database is null)
            {
                return;
            }

            // Edits go to this clone, which Save hands back through
            // ProjectProperties.SetCollection.
            ProjectProps = ProjectProperties.GetCollection().Clone() as PersistedPropertiesCollection;

            _generalProps = _projectProps.GetPPC("General", new PersistedPropertiesCollection("properties"));

            // A missing Connect section is created with an empty Apps child collection, so Save
            // has a place to write.
            if (_generalProps.GetPPC("connect", null) is null)
            {
                _generalProps.SetPPC("Connect", new PersistedPropertiesCollection("properties"));
                _generalProps.GetPPC("connect", new PersistedPropertiesCollection("properties")).SetCEC("Apps", new ChildElementCollection("Apps"));
            }

            _connectProps = _generalProps.GetPPC("connect", new PersistedPropertiesCollection("properties"));

            // Each stored element becomes a row; a missing key falls back to an empty string, to 1
            // for type and show-when, or to false for the flags.
            foreach (ChildElement kid in ProjectProperties.GetApps())
            {
                string s = kid.GetString("Caption", "");
                string filename = kid.GetString("ApplicationFilename", "");
                string id = kid.GetString("ApplicationID", "");
                int type = kid.GetInt("ApplicationType", 1);
                int when = kid.GetInt("ShowWhen", 1);
                bool keepOpen = kid.GetBoolean("KeepAppOpen", false);
                bool adminOnly = kid.GetBoolean("AdministratorOnly", false);

                ConnectApplication app = new ConnectApplication(s, filename, id, type, when, keepOpen, adminOnly)
                {
                    IconFilename = kid.GetString("IconFilename", string.Empty)
                };

                app.DataChanged += OnApplicationChange;
                Applications.Add(app);
            }

            // Subscribed only after the load loop, so filling the list does not itself set
            // HasChanges; Move also raises CollectionChanged, so reordering counts as a change.
            Applications.CollectionChanged += OnApplicationsChanged;
        }

        #endregion Constructors

        #region Public Properties

        public PersistedPropertiesCollection ProjectProps
        {
            get { return _projectProps; }
            set { _projectProps = value; NotifyPropertyChanged("ProjectProps"); }
        }

        public ObservableCollection<ConnectApplication> Applications
        {
            get { return _applications; }
            protected set { _applications = value; }
        }

        public ConnectApplication SelectedApplication
        {
            get { return _selectedApplication; }
            set { _selectedApplication = value; NotifyPropertyChanged("SelectedApplication"); }
        }

        public bool HasChanges
        {
            get { return _hasChanges; }
            set { _hasChanges = value; NotifyPropertyChanged("HasChanges"); }
        }

        public bool CanMoveUp
        {
            get { return _canMoveUp; }
            set { _canMoveUp = value; NotifyPropertyChanged("CanMoveUp"); }
        }

        public bool CanMoveDown
        {
            get { return _canMoveDown; }
            set { _canMoveDown = value; NotifyPropertyChanged("CanMoveDown"); }
        }

        #endregion Public Properties

        #region Public Methods

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        #endregion Public Methods

        #region Protected Methods

        private void OnAddConnectApplication(object sender, RoutedEventArgs e)
        {
            // The Add sets HasChanges through the collection handler, and the row's DataChanged
            // handler does so for later field edits, as for loaded rows.
            ConnectApplication app = new ConnectApplication("New Application", "", Guid.NewGuid().ToString(), 1, 1);
            app.DataChanged += OnApplicationChange;
            Applications.Add(app);

            // Selecting the new last row raises SelectionChanged, which makes it
            // SelectedApplication and updates the move buttons.
            ApplicationsList.SelectedIndex = Applications.Count - 1;
        }

        private void OnRemoveConnectApplication(object sender, RoutedEventArgs e)
        {
            if (_selectedApplication is null)
            {
                return;
            }

            try
            {
                // The index is read before removal so a nearby row can be reselected. With three
                // rows and index 2 removed, two remain and index 1 is selected; otherwise the same
                // index, now holding the next row, is selected. Removing the only row sets the
                // index to -1.
                var index = ApplicationsList.SelectedIndex;
                Applications.Remove(SelectedApplication);
                if (index > Applications.Count - 1)
                {
                    ApplicationsList.SelectedIndex = Applications.Count - 1;
                }
                else 
                {
                    ApplicationsList.SelectedIndex = index == 0 ? 0 : index;
                }
            }
            catch { };
        }

        private void OnMoveItemUp(object sender, RoutedEventArgs e)
        {
            // With nothing selected it returns; at index 0 the target index stays 0.
            if (ApplicationsList.SelectedIndex < 0)
            {
                return;
            }
            Applications.Move(ApplicationsList.SelectedIndex, ApplicationsList.SelectedIndex > 0 ? (ApplicationsList.SelectedIndex - 1) : 0);
            UpdateMoveButtons();
        }

        private void OnMoveItemDown(object sender, RoutedEventArgs e)
        {
            if (ApplicationsList.SelectedIndex >= Applications.Count)
            {
                return;
            }
            // The target is clamped to the last index, so the bottom row keeps its place.
            Applications.Move(ApplicationsList.SelectedIndex, ApplicationsList.SelectedIndex < (Applications.Count - 1) ? (ApplicationsList.SelectedIndex + 1) : Applications.Count - 1);
            UpdateMoveButtons();
        }

        private void OnApplicationsSelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Deselection events carry no added items and leave SelectedApplication as it was.
            if (e.AddedItems.Count < 1) return;

            SelectedApplication = (ConnectApplication)e.AddedItems[0];
            UpdateMoveButtons();
        }

        private void OnApplicationTypeChanged(object sender, SelectionChangedEventArgs e)
        {
            // For Type 1, KeepOpen is forced to false. The handler is detached around the reset,
            // so forcing the flag alone does not set HasChanges, and the notification then
            // refreshes the bound editor.
            if (SelectedApplication.Type == 1)
            {
                SelectedApplication.DataChanged -= OnApplicationChange;
                SelectedApplication.KeepOpen = false;
                SelectedApplication.DataChanged += OnApplicationChange;

                NotifyPropertyChanged("SelectedApplication");
            }
        }

        /// <summary>
        /// Shared by the DataChanged event of every row, loaded or added.
        /// </summary>
        private void OnApplicationChange(object sender, EventArgs e)
        {
            HasChanges = true;
        }

        private void OnApplicationsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            HasChanges = true;
        }

        private void OnSaveSettings(object sender, RoutedEventArgs e)
        {
            Save();
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            // Without changes the window closes with no prompt.
            if (HasChanges)
            {
                // Yes saves and closes, or keeps the window open if Save fails; No closes and
                // drops the edits; Cancel keeps the window open.
                var res = System.Windows.MessageBox.Show("You may have unsaved changes.  Would you like to save now?", "Save Warning", MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);

                if (res == MessageBoxResult.Yes)
                {
                    e.Cancel = !Save();
                    return;
                }
                else if (res == MessageBoxResult.Cancel)
                {
                    e.Cancel = true;
                }
            }
        }

        private void OnCreateNewApplicationID(object sender, RoutedEventArgs e)
        {
            if (SelectedApplication != null)
            {
                // Setting ID raises the row's DataChanged, so HasChanges is set; the property
                // notification refreshes the ID shown in the editor.
                SelectedApplication.ID = System.Guid.NewGuid().ToString();
                NotifyPropertyChanged("SelectedApplication");
            }
        }

        #endregion Protected Methods

        #region Private Methods

        private void UpdateMoveButtons()
        {
            // With three rows, index 0 gives up false and down true, index 2 gives up true and
            // down false, and -1 gives both false.
            CanMoveUp = ApplicationsList.SelectedIndex > 0;
            CanMoveDown = ApplicationsList.SelectedIndex > -1 && ApplicationsList.SelectedIndex < Applications.Count - 1;
        }

        private bool Save()
        {
            try
            {
                // The existing Apps elements are cleared and rebuilt from Applications in display
                // order, so the list order becomes the stored order.
                ChildElementCollection apps = _connectProps.GetCEC("Apps", new ChildElementCollection("children"));
                apps.Clear();

                foreach (ConnectApplication app in Applications)
                {
                    ChildElement kid = new ChildElement("app", "");
                    kid.SetString("ApplicationFilename", app.Filename);
                    kid.SetString("IconFilename", app.IconFilename);
                    // An empty ID gets a fresh GUID and an empty caption becomes "New
                    // Application", but only in the written element; the row object keeps its
                    // empty value.
                    kid.SetString("ApplicationID", string.IsNullOrEmpty(app.ID) ? Guid.NewGuid().ToString(): app.ID);
                    kid.SetString("Caption", string.IsNullOrEmpty(app.Caption) ? "New Application": app.Caption);
                    kid.SetInt("ApplicationType", app.Type);
                    kid.SetInt("ShowWhen", app.ShowWhen);
                    kid.SetBoolean("AdministratorOnly", app.AdminOnly);
                    // The key is written only when true.
                    if (app.KeepOpen) kid.SetBoolean("KeepAppOpen", true);

                    apps.Add(kid);
                }

                //Apply the settings specifically to the course
                StateData.Database.Course.SaveProjectProperties(ProjectProps);

                //And to the variable that will be returned if we're keeping track of our settings.
                ProjectProperties.SetCollection(ProjectProps);

                // Cleared only once saved, so a failed save keeps the closing prompt.
                HasChanges = false;
            }
            catch (Exception ex)
            {
                // Any exception shows the message and returns false, which keeps the window open
                // when Save is called from OnWindowClosing.
                MessageBox.Show("Could not save Project Settings.\n\n Error: " + ex.Message, "Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            return true;
        }

        #endregion Private Methods
    }
}
