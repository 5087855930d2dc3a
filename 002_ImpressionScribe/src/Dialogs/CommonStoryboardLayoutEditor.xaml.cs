/*
 * Edits the project's common storyboard layout markup and the "Supports" flags kept in the
 * sbGeneral section of project properties. All edits go into a clone of the project properties,
 * and each edit from either the layout editor or a checkbox bumps an edit counter and marks the
 * window dirty. A save validates and compacts the markup, stores it in the clone, snapshots the
 * clone and writes that snapshot to the database on a background task. LayoutSaveCoordinator
 * allows one save per database at a time, and the save is refused or left unapplied if
 * StateData.Database is no longer the object seen when the editor opened. After a successful write
 * the snapshot becomes the live project properties and both change events fire; edits made while
 * the save ran keep the window dirty. Closing asks for confirmation while a save is running or
 * changes are unsaved.
 */
using System;
using System.ComponentModel;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Xml;
using System.Xml.Linq;
using Impression.Persistence;
using ImpressionScribe.UserControls;

namespace ImpressionScribe.Dialogs {
    /// <summary>
    /// Interaction logic for CommonStoryboardLayoutEditor.xaml
    /// </summary>
    public partial class CommonStoryboardLayoutEditor : Window, INotifyPropertyChanged {
        #region Events
        /// <summary>
        /// Raised only after a database write has finished and been applied to the project this
        /// editor was opened for.
        /// </summary>
        public event CommonLayoutChangedEventHandler CommonLayoutChanged;
        public event CommonPropertiesChangedEventHandler CommonPropsChanged;
        #endregion

        /// <summary>
        /// Working copy of the project properties; edits reach the live ProjectProperties only
        /// through SetCollection after a successful save.
        /// </summary>
        private PersistedPropertiesCollection _projectProps;
        /// <summary>
        /// The sbGeneral section of the working copy, fetched with an empty "properties" collection
        /// as fallback; the Supports flags and CommonLayout are read and written here.
        /// </summary>
        private PersistedPropertiesCollection _sbGeneralProps;
        private bool _hasChanges;
        private bool _isSaving;
        /// <summary>
        /// Set only once a save requested from the close prompt has succeeded with no newer edits,
        /// so the following Close call passes straight through OnWindowClosing.
        /// </summary>
        private bool _allowClose;
        /// <summary>
        /// Set by the Closed handler; once true, SaveAsync starts no new save and stops updating
        /// the window's status.
        /// </summary>
        private bool _editorClosed;
        /// <summary>
        /// Incremented on every edit; SaveAsync compares it with the value captured at save start
        /// to detect edits made while the save was running.
        /// </summary>
        private int _editVersion;
        /// <summary>
        /// Database object captured when the editor is created; saves compare it by reference with
        /// StateData.Database to detect that another project has been opened since.
        /// </summary>
        private readonly object _databaseAtOpen = StateData.Database;

        public bool IsSaving {
            get { return _isSaving; }
            // Also notifies CanSave because that value is derived from IsSaving.
            private set {
                _isSaving = value;
                NotifyPropertyChanged("IsSaving");
                NotifyPropertyChanged("CanSave");
            }
        }

        /// <summary>
        /// Has no backing field, so the HasChanges and IsSaving setters raise its change
        /// notification.
        /// </summary>
        public bool CanSave {
            get { return HasChanges && !IsSaving; }
        }

        private string _saveStatus = "";
        public string SaveStatus {
            get { return _saveStatus; }
            private set {
                _saveStatus = value;
                NotifyPropertyChanged("SaveStatus");
            }
        }

        /// <summary>
        /// Time after which a save that is still running replaces the status with the
        /// not-responding notice; the save itself keeps running and is still awaited.
        /// </summary>
        internal TimeSpan SaveNoticeDelay = TimeSpan.FromSeconds(2);

        /// <summary>
        /// The layout text is loaded from the live project properties, falling back to an empty
        /// Layout element, before EditorChanged is subscribed, so any change notification from that
        /// assignment never reaches OnLayoutEditorChanged.
        /// </summary>
        public CommonStoryboardLayoutEditor() {
            InitializeComponent();
            this.DataContext = this;
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            this.Owner = Application.Current.MainWindow;
            this.Closed += (s, e) => _editorClosed = true;

            CommonLayoutEditor.LayoutString = ProjectProperties.SbGeneral.GetString("CommonLayout", "<Layout category='other'></Layout>");
            CommonLayoutEditor.EditorChanged += OnLayoutEditorChanged;
            CommonLayoutEditor.EditorSaveRequest += OnSaveCommonLayout;
            CommonLayoutEditor.Redraw();

            // The clone is taken after the layout is loaded, and the checkbox values read from it
            // are independent of the live properties until a save succeeds.
            _projectProps = ProjectProperties.GetCollection().Clone() as PersistedPropertiesCollection;
            _sbGeneralProps = _projectProps.GetPPC("sbGeneral", new PersistedPropertiesCollection("properties"));
        }

        public bool HasChanges {
            get { return _hasChanges; }
            set {
                _hasChanges = value;
                this.NotifyPropertyChanged("HasChanges");
                NotifyPropertyChanged("CanSave");
            }
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info) {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(info));
        }

        #endregion

        #region Supports Properties
        /// <summary>
        /// Each Supports flag reads its boolean from the working sbGeneral section and writes
        /// through SetCommonProperty.
        /// </summary>
        public bool SupportsNavigation {
            get { return _sbGeneralProps.GetBoolean("SupportsNavigation"); }
            set { SetCommonProperty("SupportsNavigation", value); }
        }

        public bool SupportsAutoAdvance {
            get { return _sbGeneralProps.GetBoolean("SupportsAutoAdvance"); }
            set { SetCommonProperty("SupportsAutoAdvance", value); }
        }

        public bool SupportsStudentText {
            get { return _sbGeneralProps.GetBoolean("SupportsStudentText"); }
            set { SetCommonProperty("SupportsStudentText", value); }
        }

        public bool SupportsStudentDirections {
            get { return _sbGeneralProps.GetBoolean("SupportsStudentDirections"); }
            set { SetCommonProperty("SupportsStudentDirections", value); }
        }

        /// <summary>
        /// This flag is stored under the key "SupportsCompleteWhen", not under its property name.
        /// </summary>
        public bool SupportsCompletionCriteria {
            get { return _sbGeneralProps.GetBoolean("SupportsCompleteWhen"); }
            set { SetCommonProperty("SupportsCompleteWhen", value); }
        }

        public bool SupportsAllChildrenComplete {
            get { return _sbGeneralProps.GetBoolean("SupportsAllChildrenComplete"); }
            set { SetCommonProperty("SupportsAllChildrenComplete", value); }
        }

        public bool SupportsNarrationComplete {
            get { return _sbGeneralProps.GetBoolean("SupportsNarrationComplete"); }
            set { SetCommonProperty("SupportsNarrationComplete", value); }
        }

        public bool SupportsCommonActionsComplete {
            get { return _sbGeneralProps.GetBoolean("SupportsCommonActionsComplete"); }
            set { SetCommonProperty("SupportsCommonActionsComplete", value); }
        }

        public bool SupportsRemedCustomMessages {
            get { return _sbGeneralProps.GetBoolean("SupportsRemedCustomMessages"); }
            set { SetCommonProperty("SupportsRemedCustomMessages", value); }
        }

        public bool SupportsRemedExtendedCustomMessages {
            get { return _sbGeneralProps.GetBoolean("SupportsRemedExtendedCustomMessages"); }
            set { SetCommonProperty("SupportsRemedExtendedCustomMessages", value); }
        }

        public bool SupportsRemedStoryboardRange {
            get { return _sbGeneralProps.GetBoolean("SupportsRemedStoryboardRange"); }
            set { SetCommonProperty("SupportsRemedStoryboardRange", value); }
        }

        public bool SupportsRemedMessageNarration {
            get { return _sbGeneralProps.GetBoolean("SupportsRemedMessageNarration"); }
            set { SetCommonProperty("SupportsRemedMessageNarration", value); }
        }

        public bool SupportsStoryboardCommandsComplete {
            get { return _sbGeneralProps.GetBoolean("SupportsStoryboardCommandsComplete"); }
            set { SetCommonProperty("SupportsStoryboardCommandsComplete", value); }
        }

        public bool SupportsCommandObjectsComplete {
            get { return _sbGeneralProps.GetBoolean("SupportsCommandObjectsComplete"); }
            set { SetCommonProperty("SupportsCommandObjectsComplete", value); }
        }

        public bool SupportsObjectDefined {
            get { return _sbGeneralProps.GetBoolean("SupportsObjectDefined"); }
            set { SetCommonProperty("SupportsObjectDefined", value); }
        }
        #endregion

        private void OnLayoutEditorChanged(object sender, EventArgs e) {
            _editVersion++;
            HasChanges = true;
        }

        /// <summary>
        /// Yields first so the editor finishes its own save command before the save runs.
        /// Afterwards the editor's dirty flag is made to match this window's flag, unless the
        /// window has been closed meanwhile.
        /// </summary>
        private async void OnSaveCommonLayout(object sender, EditorSaveRequestEventArgs e) {
            // Let the editor release its own command path before reporting the outcome.
            await Task.Yield();
            await SaveAsync(e.Contents.ToString());
            if (!_editorClosed)
                CommonLayoutEditor.HasChanges = HasChanges;
        }


		private void OnExitWindow(object sender, RoutedEventArgs e) {
            this.Close();
		}

        /// <summary>
        /// The Save command saves the editor's current text; any exception that escapes SaveAsync
        /// is shown in an error box.
        /// </summary>
        private async void OnSaveSelected(object sender, ExecutedRoutedEventArgs e) {
            try {
                await SaveAsync(CommonLayoutEditor.LayoutString);
            }
            catch (Exception ex) {
                Xceed.Wpf.Toolkit.MessageBox.Show("save failed.\n\nError: " + ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Returns true only when the write finished and was applied to the current project. It
        /// returns false at once while another save from this window runs, after the window has
        /// closed, or when the project has changed since the editor opened; in that last case
        /// nothing is written.
        /// </summary>
        private async Task<bool> SaveAsync(string layout) {
            if (IsSaving || _editorClosed)
                return false;
            // Assigned only after the coordinator slot is taken, so the finally block releases
            // only a slot this call acquired.
            object savingDatabase = null;
            if (!ReferenceEquals(_databaseAtOpen, StateData.Database)) {
                SaveStatus = "The project changed. Copy your markup before closing this editor, then reopen it for the intended project. Nothing was saved by this attempt.";
                return false;
            }

            try {
                if (StateData.Database == null) {
                    MessageBox.Show("No database exists", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    return false;
                }

                if (!CommonLayoutEditor.LayoutIsValid) {
                    MessageBox.Show("Layout markup contains errors.  Markup must validate before saving.\n\nError: " + CommonLayoutEditor.ValidationErrorMessage, "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                    return false;
                }

                // Parse XML string to check for problems
                try {
                    // A parse failure shows its message with OK and Cancel: OK goes on and saves
                    // anyway, Cancel stops the save.
                    var xle = XElement.Parse(layout);
                    if (xle == null)
                        Xceed.Wpf.Toolkit.MessageBox.Show("XML cannot be parsed.", "Document Error", MessageBoxButton.OKCancel, MessageBoxImage.Warning);
                }
                catch (Exception ex) {
                    if (Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Document Error", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.Cancel)
                        return false;
                }

                try {
                    // The compacted layout is written into the working copy before the database
                    // write is attempted, so it stays there even when the write later fails.
                    var strLayout = RemoveFormatting((layout ?? string.Empty).ToString());
                    _sbGeneralProps.SetString("CommonLayout", strLayout);

                var database = StateData.Database;
                // The snapshot freezes what is written and later applied, so edits made during the
                // await change only the working copy.
                var snapshot = (PersistedPropertiesCollection)_projectProps.Clone();
                var version = _editVersion;
                var editorTextAtSave = CommonLayoutEditor.LayoutString;
                // When TryBegin reports false for this database, nothing is written and the edits
                // stay unsaved.
                if (!LayoutSaveCoordinator.TryBegin(database)) {
                    SaveStatus = "Another layout save is still waiting for the database. Your edits remain unsaved. Wait for its result before saving again.";
                    return false;
                }
                savingDatabase = database;
                IsSaving = true;
                SaveStatus = "Saving layout... You can continue editing; newer edits will remain unsaved.";
                // Runs the write on the thread pool so the window keeps responding and can go on
                // editing.
                var saving = Task.Run(() => database.Course.SaveProjectProperties(snapshot));
                // If the delay finishes first the status is changed to the not-responding notice,
                // but the save is still awaited below.
                if (await Task.WhenAny(saving, Task.Delay(SaveNoticeDelay)) != saving && !_editorClosed)
                    SaveStatus = "Database not responding. Contact IT to check the server and network. Keep this editor open; your markup is retained. Waiting for the save result...";
                // A failed write rethrows here and is handled by the catch block below.
                await saving;
                if (_editorClosed)
                    return false;
                // When the project was switched during the write, the result is not applied to the
                // current project's settings.
                if (!ReferenceEquals(database, StateData.Database)) {
                    SaveStatus = "The save finished for the previous project. This editor has not updated the current project's settings.";
                    return false;
                }
                ProjectProperties.SetCollection(snapshot);
                CommonLayoutChanged?.Invoke(this, new CommonLayoutChangedEventArgs(strLayout));
                CommonPropsChanged?.Invoke(this, new CommonPropertiesChangedEventArgs(snapshot));
                // Edits made during the save keep the window dirty: start at version 5, two more
                // edits make it 7, so HasChanges stays true. The text comparison also catches
                // changes that did not bump the counter.
                HasChanges = _editVersion != version ||
                             !string.Equals(editorTextAtSave, CommonLayoutEditor.LayoutString, StringComparison.Ordinal);
                CommonLayoutEditor.HasChanges = HasChanges;
                SaveStatus = HasChanges
                    ? "Layout saved. Newer edits have not been saved."
                    : "Layout saved.";
                return true;
                }
                catch (Exception ex) {
                    // After the window has closed, the failure is only reported and no window
                    // state is touched.
                    if (_editorClosed) {
                        DatabaseFailure.Report("finish the common layout save after closing its editor", ex, false);
                        return false;
                    }
                    // A failed write leaves both this window and the editor marked dirty so the
                    // markup can be saved again.
                    HasChanges = true;
                    CommonLayoutEditor.HasChanges = true;
                    SaveStatus = "Save could not be confirmed. Your markup is retained. Contact IT if the database is unavailable, then retry when the connection is restored.";
                    DatabaseFailure.Report("save the common storyboard layout", ex, true);
                    return false;
                }
            }
            catch (Exception ex) {
                // Catches failures from the checks that run before the inner try, such as
                // validation or the message boxes.
                DatabaseFailure.Report("validate the project before saving the common layout", ex, true);
                return false;
            }
            finally {
                // Releases the coordinator slot and clears the saving flag; after closing, the
                // field is cleared directly so no property change notifications are raised.
                if (savingDatabase != null) LayoutSaveCoordinator.End(savingDatabase);
                if (_editorClosed) {
                    _isSaving = false;
                }
                else {
                    IsSaving = false;
                }
            }
        }

        // Propagate common property boolean into overall project storyboard properties collection.
        private void SetCommonProperty(string propName, bool value) {
            // Setting the value a flag already has neither marks changes nor bumps the edit
            // counter.
            if (_sbGeneralProps.GetBoolean(propName) == value)
                return;

            _sbGeneralProps.SetBoolean(propName, value);
            _editVersion++;
            HasChanges = true;
            CommonLayoutEditor.HasChanges = true;
        }

        /// <summary>
        /// WPF reads e.Cancel when this async handler returns at its first await, so Cancel must be
        /// set before any await; a save that succeeds then closes the window again through Close
        /// with _allowClose set.
        /// </summary>
        private async void OnWindowClosing(object sender, CancelEventArgs e) {
            if (_allowClose)
                return;
            // Yes closes while the save keeps running; any other answer keeps the window open.
            if (IsSaving) {
                e.Cancel = Xceed.Wpf.Toolkit.MessageBox.Show("A database save is still waiting for a result. Close this editor without waiting?\n\nNewer unsaved edits will be discarded. The save already sent to the database cannot be canceled here and may still finish. Reopen the project later to verify the saved layout.\n\nChoose No to keep the editor open and copy your markup before closing.", "Close Layout Editor?", MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) != MessageBoxResult.Yes;
                return;
            }
            // No closes without saving; Cancel keeps the window open.
            if (HasChanges) {
                var result = Xceed.Wpf.Toolkit.MessageBox.Show("You may have unsaved changes.  Would you like to save now?", "Save Warning", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning);
                if (result == MessageBoxResult.Yes) {
                    e.Cancel = true;
                    // The window closes only if the save succeeded and left nothing unsaved; the
                    // check after Task.Yield catches edits that arrived in between. A failed save
                    // leaves it open.
                    if (await SaveAsync(CommonLayoutEditor.LayoutString) && !HasChanges) {
                        await Task.Yield();
                        if (HasChanges)
                            return;
                        _allowClose = true;
                        Close();
                    }
                }
                else if (result == MessageBoxResult.Cancel)
                    e.Cancel = true;
            }
        }

        /// <summary>
        /// Removes every tab, newline and carriage return, including any inside text or attribute
        /// values, then reserializes without indentation:
        /// "&lt;Layout&gt;\n\t&lt;a/&gt;\n&lt;/Layout&gt;" becomes "&lt;Layout&gt;&lt;a
        /// /&gt;&lt;/Layout&gt;". If that text does not parse, the input is returned unchanged with
        /// its formatting.
        /// </summary>
        private string RemoveFormatting(string layout) {
            var result = Regex.Replace(layout, @"\t|\n|\r", "");

            try {
                result = XElement.Parse(result).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
            }
            catch (Exception ex) {
                Console.WriteLine("Could not parse XML element.  Data will be saved with some formatting.\n\nError: " + ex.Message);
                return layout;
            }

            return result;
        }
    }
}
