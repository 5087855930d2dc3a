/*
 * Hosts the course map tree where a user picks a lesson, shows that lesson's modification details
 * and lock status, and opens it for viewing or editing. The course map is loaded from the current
 * database on a BackgroundWorker, started by Reload or by a database change, and the completion
 * handler fills the map editor on the UI thread. Selecting a node reads the lesson and recomputes
 * a LockDescription from the database locks. Opening a lesson first saves the lesson already open
 * (silently or after a prompt, depending on autosave preferences), then loads the new one with a
 * view or edit lock.
 */
using Fluent;
using Impression.DB;
using Impression.Persistence;
using ImpressionScribe.Dialogs;
using System;
using System.ComponentModel;
using System.Windows;
using Impression.Editors.MapEditors;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Controls;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Interaction logic for LessonSelector.xaml
    /// </summary>
    public partial class LessonSelector : UserControl, INotifyPropertyChanged
    {
        #region Locals

        #region Protected

        /// <summary>
        /// Database used for reads; refreshed from StateData on database change and again before
        /// each open.
        /// </summary>
        ContentDatabase _db;
        /// <summary>
        /// Filled by the background loader; the modification-detail getters index its
        /// LessonDescriptions, so they expect a load to have finished.
        /// </summary>
        CourseDescription _courseDescription;
        CourseMap _courseMap;
        Lesson _selectedLesson;
        /// <summary>
        /// Starts as an empty description (no message, no lock), the same value used for an
        /// unlocked lesson.
        /// </summary>
        LockDescription _currentLock = new LockDescription();
        string _busyMessage = String.Empty;

        #endregion

        #endregion

        #region Constructor

        public LessonSelector()
        {
            this.InitializeComponent();
            // XAML bindings resolve against this control's own properties, which is why it
            // implements INotifyPropertyChanged.
            this.DataContext = this;

            CME.LabelStyle = Impression.Editors.MapEditors.LabelStyles.Title;
            CME.TreeView.ShowLines = true;

            // The constructor only captures the current database; the course map is first loaded
            // when Reload is called or this event fires.
            StateData.DatabaseChanged += OnDatabaseChanged;
            _db = StateData.Database;
        } 

        #endregion

        #region Public

        /// <summary>
        /// Re-reads the course map and descriptions from the database in the background and
        /// rebuilds the tree.
        /// </summary>
        public void Reload()
        {
            LoadCourseMap();
        }

        public Impression.Persistence.Lesson SelectedLesson
        {
            get { return this._selectedLesson; }
            set
            {
                _selectedLesson = value;

                // Determine if the lesson is locked and by whom.  (If it isn't locked, the result will
                // be LockTypes.None.
                _currentLock = GetLockDescription();

                // Update dependent properties.
                this.NotifyPropertyChanged("SelectedLesson");
                // Every property derived from the selected lesson is raised here, so one
                // assignment refreshes all bound details.
                this.NotifyPropertyChanged("SelectedLessonCreatedBy");
                this.NotifyPropertyChanged("SelectedLessonCreatedDate");
                this.NotifyPropertyChanged("SelectedLessonLastModifiedBy");
                this.NotifyPropertyChanged("SelectedLessonLastModifiedDate");
                this.NotifyPropertyChanged("SelectedLessonStoryboardNum");
                this.NotifyPropertyChanged("CurrentLock");
            }
        }

        /// <summary>
        /// Returns "Unknown" when nothing is selected or the course description has no entry for
        /// the lesson's ID; otherwise reads the ModifiedBy property with the same fallback.
        /// </summary>
        public string SelectedLessonLastModifiedBy
        {
            get
            {
                string defaultValue = "Unknown";
                if (this._selectedLesson == null)
                    return defaultValue;

                if (this._courseDescription.LessonDescriptions[this._selectedLesson.LessonID] == null)
                    return defaultValue;

                return this._selectedLesson.Properties.GetString("ModifiedBy", defaultValue);
            }
        }

        /// <summary>
        /// Same fallback rules as SelectedLessonLastModifiedBy, reading the ModifiedDate property
        /// instead.
        /// </summary>
        public string SelectedLessonLastModifiedDate
        {
            get
            {
                string defaultValue = "Unknown";
                if (this._selectedLesson == null)
                    return defaultValue;

                if (this._courseDescription.LessonDescriptions[this._selectedLesson.LessonID] == null)
                    return defaultValue;

                return this._selectedLesson.Properties.GetString("ModifiedDate", defaultValue);
            }
        }

        /// <summary>
        /// Total storyboards across all maps of the lesson, e.g. two maps of lengths 3 and 5 give
        /// 8; no selection gives 0.
        /// </summary>
        public int SelectedLessonStoryboardNum
        {
            get
            {
                int i = 0;

                if (this._selectedLesson == null)
                    return i;

                foreach (LessonMap map in this._selectedLesson.Maps)
                {
                    i += map.Length;
                }

                return i;
            }
        }

        /// <summary>
        /// Not raised by the SelectedLesson setter; OnMapSelectionChanged raises it after each
        /// selection change.
        /// </summary>
        public bool LessonIsSelected
        {
            get { return (this._selectedLesson != null); }
        }

        public LockDescription CurrentLock
        {
            get { return this._currentLock; }
        }

        public string BusyMessage
        {
            get { return _busyMessage; }
            set
            {
                _busyMessage = value;
                NotifyPropertyChanged("BusyMessage");
            }
        }

        #endregion

        #region Events

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(String info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        public void OnGotFocus(object sender, RoutedEventArgs e)
        {
        }

        /// <summary>
        /// Opens the lock manager for the selected lesson; any failure, including one while showing
        /// the dialog, is reported rather than thrown.
        /// </summary>
        private void OnLaunchLockManagerClick(object sender, RoutedEventArgs e)
        {
            try
            {
                LockManagerDialog lmDialog = new LockManagerDialog(_selectedLesson);
                lmDialog.ShowDialog();

                // If the dialog closed with OK, then some locks may have been deleted.  We need to refresh the lesson's locks to make sure 
                // the lesson selector's LockDescription is correct.  We can accomplish this by using our property setter.
                if (lmDialog.DialogResult.GetValueOrDefault())
                {
                    this.SelectedLesson = this.SelectedLesson;
                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("open the lesson lock manager", ex);
            }
        }

        /// <summary>
        /// A cleared database leaves the current tree and selection as they are; only a non-null
        /// database triggers a reload.
        /// </summary>
        private void OnDatabaseChanged(object sender, EventArgs e)
        {
            _db = StateData.Database;
            if (_db != null)
            {
                this.LoadCourseMap();
            }
        }

        /// <summary>
        /// An empty selection keeps the previously selected lesson, so its details and lock stay
        /// displayed.
        /// </summary>
        private void OnMapSelectionChanged(object sender, EventArgs e)
        {
            CourseMapEditor cme = sender as CourseMapEditor;
            if (!string.IsNullOrEmpty(cme.SelectedItem))
            {
                try { this.SelectedLesson = _db.Lessons.GetLesson(cme.SelectedItem); }
                catch (Exception ex)
                {
                    // On a read failure the selection is cleared, so the lock and detail
                    // properties fall back to their defaults.
                    this.SelectedLesson = null;
                    DatabaseFailure.Report("read the selected lesson", ex);
                }
            }

            this.NotifyPropertyChanged("LessonIsSelected");
        }

        /// <summary>
        /// Opens the selected lesson.
        /// </summary>
        private void OnOpenLessonClick(object sender, EventArgs e)
        {
            // Only IDs present in the loaded course map are opened; before any map is loaded the
            // button does nothing.
            if (_courseMap != null && _courseMap.Contains(CME.SelectedItem))
            {
                this.OpenLessonById(CME.SelectedItem);
            }
        }

        /// <summary>
        /// Returns true only when the lesson loads successfully. readOnly, when given, overrides
        /// the "open read-only" checkbox; an unchecked or indeterminate checkbox means an edit
        /// lock.
        /// </summary>
        internal bool OpenLessonById(string lessonId, bool? readOnly = null)
        {
            try
            {
                // Re-read so an open requested from outside the control uses the current database,
                // not the one captured earlier.
                this._db = StateData.Database;
                if (_db == null || string.IsNullOrEmpty(lessonId))
                {
                    return false;
                }//protocol lessons can't be opened

                // Only descriptions of type Lesson can be opened; a missing description or any
                // other type returns false without touching the current lesson.
                LessonDescription lessonDescription = _db.Lessons.GetDescription(lessonId, true);

                if (lessonDescription == null || lessonDescription.LessonType != LessonTypes.Lesson)
                {
                    return false;
                }
                //save current loaded lesson before attempting to open another one...user could be abandoning editing session and may not have pressed save
                if (StateData.Lesson != null && StateData.CanOfferLessonSave() && Properties.Settings.Default.Preferences != null)
                {
                    // With these autosave options the open lesson is saved without asking, but
                    // only if it still exists in the database and is editable.
                    if (Properties.Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.storyboardChanged ||
                        Properties.Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.lessonClosed)
                    {
                        if (StateData.Database.Lessons.Exists(StateData.Lesson))
                        {
                            if (StateData.LessonIsEditable)
                            {
                                bool saveResult = HelperFunctions.SaveLesson(StateData.Lesson);
                                if (!saveResult)
                                {
                                    // A failed save aborts the open, leaving the current lesson
                                    // loaded.
                                    return false;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Short-circuit order matters: non-editable lessons never prompt, and
                        // existence is checked only after the user answers Yes.
                        if (StateData.LessonIsEditable &&
                            MessageBox.Show("Your lesson may have unsaved changes.  Would you like to save now?", "Save Lesson",
                            System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes
                            &&
                            StateData.Database.Lessons.Exists(StateData.Lesson))
                        {
                            // Try to save the lesson
                            bool result = HelperFunctions.SaveLesson(StateData.Lesson);
                            // If the lesson didn't save, cancel loading a new one
                            if (!result)
                            {
                                return false;
                            }
                        }
                    }
                }
                // After saving the old lesson, load the new one
                LessonLockTypes lessonLockTypes = ((readOnly ?? this.chkOpenReadOnly.IsChecked.GetValueOrDefault()) ? LessonLockTypes.ViewLesson : LessonLockTypes.EditLesson);

                // The lock type chosen above is passed to the loader, which decides whether the
                // lesson opens for viewing or editing.
                LessonLoadResults result2 = LessonInitializer.LoadLesson(_db.Lessons.GetLesson(lessonId), lessonLockTypes);
                if (result2 == LessonLoadResults.Success)
                {
                    // Closes the popup hosting this selector only when the lesson actually loaded;
                    // on failure it stays open so the user can retry.
                    PopupService.RaiseDismissPopupEvent(this, DismissPopupMode.Always, DismissPopupReason.Undefined);
                }
                return result2 == LessonLoadResults.Success;
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("open the lesson", ex);
                return false;
            }
        }

        /// <summary>
        /// Maps the lesson's database locks to a message: none gives an empty description, more
        /// than one gives a message with no lock attached, and one lock gives a message carrying
        /// that lock.
        /// </summary>
        private LockDescription GetLockDescription()
        {
            try
            {
                LockDescription results = null;
                if (_selectedLesson == null)
                {
                    results = new LockDescription();
                }
                else
                {
                    ReadOnlyCollection<DBLock> locks = _db.Locks.GetLocks(_selectedLesson.LessonID);
                    if (locks == null || locks.Count == 0)
                    {
                        // Lesson is not locked.
                        results = new LockDescription();
                    }
                    else if (locks.Count > 1)
                    {
                        // Multiple locks are in place...  There should only be one lock, so we'll report
                        // a corrupt lock info state.
                        results = new LockDescription("Multiple locks exist.");
                    }
                    else
                    {
                        // We only have one lock
                        if (locks[0].LockType == LessonLockTypes.Closed)
                        {
                            // A single lock of a type not matched by these three branches, such as
                            // ViewLesson, leaves results null, so null is returned.
                            results = new LockDescription("This lesson is closed and cannot be edited.", locks[0]);
                        }
                        else if (locks[0].LockType == LessonLockTypes.EditLesson)
                        {
                            results = new LockDescription(string.Format("{0} currently has this lesson locked.", locks[0].Username), locks[0]);
                        }
                        else if (locks[0].LockType == LessonLockTypes.Administrator)
                        {
                            results = new LockDescription("This lesson has been locked by an administrator.", locks[0]);
                        }
                    }
                }

                return results;
            }
            catch (Exception ex)
            {
                // Reported without notifying the user, because this runs on every selection
                // change; the UI shows a placeholder message instead.
                DatabaseFailure.Report("read the lesson lock status", ex, notifyUser: false);
                return new LockDescription("Lesson lock status is unavailable.");
            }
        }

        internal class BusyMessages
        {
            public const string Loading = "Loading. Please Wait...";
        }

        /// <summary>
        /// The busy indicator is set before the worker starts and cleared in the completion handler
        /// whatever the outcome.
        /// </summary>
        private void LoadCourseMap()
        {
            this.BusyMessage = BusyMessages.Loading;
            this._busyIndicator.IsBusy = true;

            using (BackgroundWorker loadPresentationWorker = new BackgroundWorker())
            {
                // DoWork runs off the UI thread; RunWorkerCompleted is raised back on the UI
                // thread, where the map editor may be touched.
                loadPresentationWorker.DoWork += OnInitializeCourseMapWorkerDoWork;
                loadPresentationWorker.RunWorkerCompleted += OnInitializeCourseMapWorkerComplete;
                loadPresentationWorker.RunWorkerAsync();
            }
        }

        private void OnInitializeCourseMapWorkerDoWork(object sender, DoWorkEventArgs e)
        {
            // Returning early leaves e.Result null, so the completion handler only clears the busy
            // indicator and the old tree remains.
            if (_db == null) { return; }
            if (!_db.Validate(true)) { return; }
            try
            {
                // Both fields are written on the worker thread and read by the completion handler
                // and the detail getters afterwards.
                _courseMap = _db.Course.GetCourseMap();
                _courseDescription = _db.Course.GetCourseDescription(false);

                e.Result = _courseDescription;
            }
            catch
            {
                // The rethrown exception reaches the completion handler as e.Error, where it is
                // reported.
                throw;
            }
        }

        private void OnInitializeCourseMapWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            this._busyIndicator.IsBusy = false;

            if (e.Cancelled)
            {
                return;
            }

            if (e.Error != null)
            {
                DatabaseFailure.Report("load the course map", e.Error);
                return;
            }

            // Only a CourseDescription result rebuilds the tree; the map comes from the field set
            // by the worker.
            CourseDescription rp = e.Result as CourseDescription;

            if (rp != null)
            {
                CME.LoadMap(_courseMap, rp.LessonDescriptions);
            }
        }

        #endregion
    }

    /// <summary>
    /// Immutable pair of a display message and the lock it describes. Lock is null both when the
    /// lesson is unlocked and when the message reports multiple locks or an unavailable status, so
    /// LockInfo is what tells these cases apart.
    /// </summary>
    public class LockDescription
    {
        protected string _lockInfo;
        protected DBLock _lock;

        public LockDescription()
        {
            _lockInfo = "";
            _lock = null;
        }

        public LockDescription(string lockInfo)
        {
            _lockInfo = lockInfo;
            _lock = null;
        }

        public LockDescription(string lockInfo, DBLock dbLock)
        {
            _lockInfo = lockInfo;
            _lock = dbLock;
        }

        public string LockInfo
        {
            get { return _lockInfo; }
        }

        public DBLock Lock
        {
            get { return _lock; }
        }
    } 
}
