/*
 * Edits a course's structure (adding, renaming, moving, nesting and deleting lessons and groups),
 * switches administrator lesson locks on and off through checkboxes, and opens the selected
 * lesson. The course is read on a BackgroundWorker as a snapshot with a version, retried on SQL
 * Server deadlocks, and handed to CME.LoadMap. Edits accumulate until Save in the added, modified
 * and deleted description collections, the lock-change dictionary, the IsDataChanged flag and the
 * ChangeTypes bits. Save needs administrator rights and confirms deletions on the UI thread, then
 * writes the map, new lessons and lock changes on a worker. Its completion handler resets the
 * pending state, refreshes the selection and may close the window or open the lesson, while
 * property-change notifications keep the bound buttons and status fields current.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.OleDb;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using ImpressionScribe;
using ImpressionScribe.Properties;
using Impression.DB;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using Microsoft.Win32;
using LessonMap = Impression.Persistence.LessonMap;
using TreeNode = System.Windows.Forms.TreeNode;
using TreeViewEventArgs = System.Windows.Forms.TreeViewEventArgs;
namespace ImpressionScribe.Dialogs
{
    public partial class CourseEditorDialog : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Starts as an empty description so CurrentLock has a value before any lesson is selected;
        /// it is replaced on every SelectedLesson assignment.
        /// </summary>
        protected LockDescription _currentLock = new LockDescription();
        /// <summary>
        /// Active database, taken from StateData in the constructor and taken again whenever the
        /// database changes.
        /// </summary>
        protected ContentDatabase db;
        /// <summary>
        /// Set from the loaded snapshot and set to null when loading fails; Save writes the current
        /// map into it before the worker runs, and the worker reads only this object.
        /// </summary>
        protected CourseDescription courseDescription;
        /// <summary>
        /// Lessons and groups created in this session and not yet saved; the save worker turns
        /// those still in the map into new lessons, and OnRequestDescription answers lookups from
        /// it.
        /// </summary>
        protected LessonDescriptionCollection addedLessonDescriptions = new LessonDescriptionCollection();
        /// <summary>
        /// Descriptions of deleted items that came from the loaded course; any entry here makes
        /// Save ask for confirmation before writing.
        /// </summary>
        protected LessonDescriptionCollection deletedLessonDescriptions = new LessonDescriptionCollection();
        /// <summary>
        /// Existing descriptions whose title or identifier was edited; each is added once, checked
        /// by LessonID.
        /// </summary>
        protected LessonDescriptionCollection modifiedLessonDescriptions = new LessonDescriptionCollection();
        protected Lesson _selectedLesson;
        /// <summary>
        /// Pending administrator-lock changes keyed by tree node name, each holding the latest
        /// checked state; the save worker applies them and then empties the dictionary.
        /// </summary>
        protected ConcurrentDictionary<string, bool> _lockChanges = new ConcurrentDictionary<string, bool>();
        /// <summary>
        /// Together with _currentLessonChanged, keeps the renamed description of the lesson open in
        /// StateData so its new title and identifier can be copied onto that lesson after a
        /// successful save.
        /// </summary>
        private LessonDescription? _currentLessonDescription;
        /// <summary>
        /// True from the start of Save until a completion handler runs; it blocks a second save and
        /// cancels any close request in between.
        /// </summary>
        private bool _isSaving;
        /// <summary>
        /// Set when closing the window started a save; the plain save completion handler closes the
        /// window and clears it, and a failed save clears it so the window stays open.
        /// </summary>
        private bool _closeAfterSave;
        /// <summary>
        /// Version returned with the course snapshot; it is passed to SaveEditorChanges and
        /// replaced by the value that returns, so each later save starts from the latest version.
        /// </summary>
        private string? _courseVersion;
        /// <summary>
        /// Waits the given number of milliseconds between course load retries; it defaults to
        /// Thread.Sleep and can be replaced by code in the same assembly.
        /// </summary>
        internal Action<int> CourseLoadRetryDelay = System.Threading.Thread.Sleep;

        /// <summary>
        /// Bits recording which kind of unsaved change exists; both can be set at once, giving 3,
        /// and the save worker clears both.
        /// </summary>
        [Flags]
        protected enum ChangeTypes
        {
            None        = 0,
            MapChange   = 1,
            LockChange  = 2,
        }

        /// <summary>
        /// Plain auto-property with no notification, so code that changes it raises PropertyChanged
        /// for it by hand.
        /// </summary>
        public bool LessonIsSelected { get; set; }

        protected bool _dataChanged = false;
        /// <summary>
        /// Set when the lesson open in StateData is renamed; ApplySavedLessonDescription reads and
        /// resets it.
        /// </summary>
        protected bool _currentLessonChanged = false;
        protected ChangeTypes _currentChanges = ChangeTypes.None;

        /// <summary>
        /// Raised after a successful save by both completion handlers.
        /// </summary>
        public event EventHandler? CourseModified;

        public CourseEditorDialog()
        {
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // The owner is set before InitializeComponent so CenterOwner can place the window over
            // the application's main window.
            Owner = Application.Current.MainWindow;
            InitializeComponent();
            // Bindings in the XAML resolve against the dialog's own properties.
            DataContext = this;
            CME.LabelStyle = Impression.Editors.MapEditors.LabelStyles.Title;
            CME.TreeView.ShowLines = true;
            StateData.DatabaseChanged += OnDatabaseChanged;
            // The handler is removed on Closed so a database change no longer reloads this window
            // once it is gone.
            Closed += (s, args) => StateData.DatabaseChanged -= OnDatabaseChanged;
            db = StateData.Database!;
            CME.DescriptionRequest += OnRequestDescription;
            CME.SelectionChanged += OnMapSelectionChanged;
            CME.MapChanged += OnMapChanged;
        }

        /// <summary>
        /// Returns true if the user logging in has administrator rights - false otherwise.
        /// </summary>
        public bool IsAdministrator => StateData.Database?.HasAccessRights(DatabaseAccessRights.Administrator) ?? false;

        /// <summary>
        /// Returns true if the currently selected course map item can be edited (if it is in the map)
        /// </summary>
        public bool CourseMapCanEdit
        {
            // True only when CME reports a non-empty selected item.
            get { return !string.IsNullOrEmpty(CME.SelectedItem); }
        }
        /// <summary>
        /// Returns True if the selected map itemn can be moved up.
        /// </summary>
        public bool CourseMapCanMoveUp
        {
            // Needs both the move to be possible and a selection; null! here compares against
            // plain null.
            get { return CME.CanMoveItem(MoveTypes.Up) && CME.SelectedItem != null!; }
        }
        /// <summary>
        ///  Returns True if the selected map item can be moved down.
        /// </summary>
        public bool CourseMapCanMoveDown
        {
            get { return CME.CanMoveItem(MoveTypes.Down) && CME.SelectedItem != null!; }
        }
        /// <summary>
        /// Returns true if the selected map item cam be indented.
        /// </summary>
        public bool CourseMapCanIndent
        {
            get { return CME.CanMoveItem(MoveTypes.Indent) && CME.SelectedItem != null!; }
        }
        /// <summary>
        /// Returns true ifthe selected map item can be outdented.
        /// </summary>
        public bool CourseMapCanOutdent
        {
            get { return CME.CanMoveItem(MoveTypes.Outdent) && CME.SelectedItem != null!; }
        }
        /// <summary>
        /// Returns true if the selected map item can be deleted.
        /// </summary>
        public bool CourseMapCanDelete
        {
            // The null check runs first, so CanDeleteItem is asked only when something is
            // selected.
            get { return CME.SelectedItem != null && CME.CanDeleteItem(); }
        }

        public bool IsDataChanged
        {
            get { return _dataChanged; }
            set
            {
                // CancelOrClose is notified too because its text is derived from this flag.
                _dataChanged = value;
                NotifyPropertyChanged("IsDataChanged");
                NotifyPropertyChanged("CancelOrClose");
            }
        }

        public string CancelOrClose
        {
            // Reads Close while nothing is pending and Cancel once any change exists; after adding
            // one lesson, for example, it reads Cancel.
            get { return IsDataChanged == false ? "Close" : "Cancel"; }
        }

        /// <summary>
        /// Gets or sets the currently selected lesson.
        /// </summary>
        public Lesson? SelectedLesson
        {
            get { return _selectedLesson; }
            set
            {
                // Any assignment, even of the same lesson, re-reads the lock status from the
                // database and refreshes every dependent binding.
                _selectedLesson = value!;
                _currentLock = GetLockDescription();
                NotifyPropertyChanged("SelectedLesson");
                NotifyPropertyChanged("SelectedLessonLastModified");
                NotifyPropertyChanged("SelectedLessonStoryboardNum");
                NotifyPropertyChanged("CurrentLock");
            }
        }

        public string SelectedLessonLastModified
        {
            get
            {
                var lastModified = "";

                if (_selectedLesson == null)
                    return lastModified;

                // Gives an empty string when no lesson is selected or the lesson has no
                // LastModified property.
                lastModified = _selectedLesson.Properties.GetString("LastModified", "");

                return lastModified;
            }
        }

        public int SelectedLessonStoryboardNum
        {
            get
            {
                // Sums the Length of every lesson map; two maps of lengths 4 and 6 give 10, and no
                // selected lesson gives 0.
                int count = 0;

                if (_selectedLesson == null)
                    return count;

                foreach (LessonMap LM in _selectedLesson.Maps)
                {
                    count += LM.Length;
                }

                return count;
            }
        }

        public LockDescription CurrentLock
        {
            get { return _currentLock; }
        }

        /// <summary>
        /// Initial text matches BusyMessages.Loading because loading is the first busy state the
        /// window shows.
        /// </summary>
        private string _busyMessage = "Loading. Please Wait...";

        public string BusyMessage
        {
            get { return _busyMessage; }
            set
            {
                _busyMessage = value;
                NotifyPropertyChanged("BusyMessage");
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;
        #region evnets
        /// <summary>
        /// Fires the PropertyChanged event with updated sender information
        /// </summary>
        /// <param name="info"></param>
        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        /// <summary>
        /// Reloads the course map when the active database changes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnDatabaseChanged(object? sender, EventArgs? e)
        {
            // Reloads the whole course from the newly active database on a background worker.
            db = StateData.Database!;
            InitializeCourseMap();
        }

        private void OnLaunchLockManagerClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // The lock manager works on the lesson selected now, which may be null when a
                // group or unsaved item is selected.
                var dialog = new LockManagerDialog(_selectedLesson, "", this);
                dialog.ShowDialog();
                if (dialog.DialogResult == true)
                {
                    // The self-assignment reruns the setter so the lock description is read again
                    // after the lock manager may have changed locks.
                    SelectedLesson = SelectedLesson;
                    // Switching checkboxes off and then calling ShowHideCheckBoxes(true) reloads
                    // the checked states from the administrator locks now stored.
                    CME.Checkboxes = false;
                    ShowHideCheckBoxes(true);
                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("open the lesson lock manager", ex, true);
            }
        }

        /// <summary>
        /// When a user selects a different lesson in the course map editor, this event is raised to allow the editor to respond.
        /// It retrieves the selected lesson if it is valid and displays some Lesson status information about it.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapSelectionChanged(object? sender, EventArgs? e)
        {
            try
            {
                // Refreshed first so the move, indent and delete buttons follow the new selection
                // even if reading the lesson fails below.
                UpdateButtonStates();

                var editor = sender as CourseMapEditor;
                CourseMap cm = db.Course.GetCourseMap();
                LessonDescription? ld = CME.Descriptions[editor!.SelectedItem];

                // Read from CME's descriptions, which include unsaved additions, so a newly added
                // lesson counts as selected here while SelectedLesson below stays null until it is
                // saved.
                LessonIsSelected = ld is { LessonType: LessonTypes.Lesson };

                try
                {
                    //If the selected item is not a lesson, do not populate SelectedLesson - leave it null
                    if (cm.Contains(editor.SelectedItem!) && db.Lessons.GetDescription(editor.SelectedItem!, true).LessonType == LessonTypes.Lesson)
                    {
                        SelectedLesson = db.Lessons.GetLesson(editor.SelectedItem!);
                    }
                    else
                    {
                        SelectedLesson = null;
                    }
                }
                catch (Exception okex)
                {
                    // An inner read failure clears the selection and reports, but still reaches
                    // the notification below.
                    SelectedLesson = null;
                    LessonIsSelected = false;
                    DatabaseFailure.Report("read the selected lesson", okex, true);
                }
                // Raised by hand because LessonIsSelected has no notifying setter.
                NotifyPropertyChanged("LessonIsSelected");
            }
            catch (Exception ex)
            {
                // Any other failure resets both selection properties so the status fields do not
                // show a stale lesson.
                LessonIsSelected = false;
                SelectedLesson = null;
                NotifyPropertyChanged("LessonIsSelected");
                DatabaseFailure.Report("read the selected lesson", ex, true);
                return;
            }
        }

        /// <summary>
        /// Fires when a map is changed.  Sets the modified flag so that the user will be prompted to save the changes.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnMapChanged(object? sender, EventArgs? e)
        {
            // Move, indent and delete states can change with any map edit, so all of them are
            // refreshed.
            UpdateButtonStates();
            IsDataChanged = true;
            // Marks a structural change; only a completed save clears it.
            _currentChanges |= ChangeTypes.MapChange;
        }

        /// <summary>
        /// Handles the button press to edit/add/remove lessons in the course editor.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnModifyCourseMapEditor(object sender, RoutedEventArgs? e)
        {
            // With no course loaded, or after a failed load, none of the buttons act.
            if (courseDescription == null) return;
            try
            {
                var btn = sender as Button;
                string CurrentLesson = CME.SelectedItem!;   //save the current lesson for later - in case the TreeView changes
                LessonDescriptionCollection ldc = courseDescription.LessonDescriptions;
                LessonDescription? ld = null;

                // The clicked button's Name chooses the action; a name not listed falls through
                // with no effect.
                switch (btn!.Name)
                {
                    case "btnAddLesson":
                        NewLessonDialog nld = new NewLessonDialog(null)
                        {
                        };
                        if (nld.ShowDialog() == true)
                        {
                            // The new lesson goes into the map and the pending additions; nothing
                            // reaches the database until Save.
                            AddNewLessonOrGroup(nld.LessonTitle, nld.LessonIdentifier, LessonTypes.Lesson);
                        }
                        break;
                    case "btnAddGroup":
                        NewGroupDialog ngm = new NewGroupDialog(null)
                        {
                        };
                        if (ngm.ShowDialog() == true)
                        {
                            AddNewLessonOrGroup(ngm.GroupTitle, ngm.GroupIdentifier, LessonTypes.Group);
                        }
                        break;
                    case "btnEditItem":

                        {
                            //Does the lesson description collection contain the currently selected item?
                            bool ContainsLesson = ldc[CurrentLesson] != null;
                            //Or, does the added lessons contain the selected item?
                            bool AddedLessonsContainsLesson = !ContainsLesson && addedLessonDescriptions[CurrentLesson] != null; ;

                            // The course's own collection wins when an item is in both; only there
                            // are edits tracked as modifications, because added items are written
                            // from the same edited description objects when the save creates them.
                            if (ContainsLesson)
                            {
                                ld = ldc[CurrentLesson];
                            }
                            else if (AddedLessonsContainsLesson)
                            {
                                ld = addedLessonDescriptions[CurrentLesson];
                            }

                            if (ld != null)
                            {
                                if (ld.LessonType == LessonTypes.Lesson)
                                {
                                    var dlg = new NewLessonDialog(ld);
                                    if (dlg.ShowDialog() == true)
                                    {
                                        ld.Title = dlg.LessonTitle;
                                        ld.Identifier = dlg.LessonIdentifier;
                                        // Recorded once per LessonID, so editing the same lesson
                                        // twice adds it only once.
                                        if (ContainsLesson && modifiedLessonDescriptions[ld.LessonID] == null)
                                            modifiedLessonDescriptions.Add(ld);

                                        CME.RefreshMap();

                                        // When the edited lesson is the one open in StateData, the
                                        // new title and identifier are kept to apply after a save.
                                        if (ld.LessonID == StateData.Lesson?.LessonID)
                                        {
                                            _currentLessonDescription = ld;
                                            _currentLessonChanged = true;
                                        }
                                    }
                                }
                                else
                                {
                                    var dlg = new NewGroupDialog(ld);
                                    if (dlg.ShowDialog() == true)
                                    {
                                        ld.Title = dlg.GroupTitle;
                                        ld.Identifier = dlg.GroupIdentifier;
                                        if (ContainsLesson && modifiedLessonDescriptions[ld.LessonID] == null)
                                            modifiedLessonDescriptions.Add(ld);

                                        CME.RefreshMap();
                                    }
                                }
                                // Set once a description was found, whether or not the edit dialog
                                // was accepted.
                                IsDataChanged = true;
                                _currentChanges |= ChangeTypes.MapChange;
                            }
                            else
                            {
                                MessageBox.Show("Selected lesson not found.");
                            }

                        }
                        break;

                    case "btnMoveUp":
                        // A move that CME reports as impossible is ignored without a message.
                        if (CME.CanMoveItem(MoveTypes.Up))
                        {
                            CME.MoveItem(MoveTypes.Up);
                        }
                        break;

                    case "btnMoveDown":
                        if (CME.CanMoveItem(MoveTypes.Down))
                        {
                            CME.MoveItem(MoveTypes.Down);
                        }
                        break;

                    case "btnIndent":
                        if (CME.CanMoveItem(MoveTypes.Indent))
                        {
                            CME.MoveItem(MoveTypes.Indent);
                        }
                        break;

                    case "btnOutdent":
                        if (CME.CanMoveItem(MoveTypes.Outdent))
                        {
                            CME.MoveItem(MoveTypes.Outdent);
                        }
                        break;

                    case "btnDelete":
                        {
                            // CME decides whether the selection may be deleted; a refusal is
                            // reported and nothing changes.
                            if (!CME.CanDeleteItem())
                            {
                                MessageBox.Show("Cannot delete  selected item.");
                                return;
                            }
                            var selectedNode = CME.TreeView.SelectedNode;
                            if (selectedNode == null)
                            {
                                return;
                            }

                            // GetNodeCount(true) counts all descendants; any child routes through
                            // the dialog that chooses between deleting only the parent or the
                            // parent with its children.
                            if (selectedNode.GetNodeCount(true) > 0)
                            {
                                var dlg = new CourseMapEditorDeleteDialog(CME.TreeView.SelectedNode);
                                if (dlg.ShowDialog() == true)
                                {
                                    var includeChildren = dlg.Action == CourseMapEditorDeleteDialog.DeleteActionTypes.ParentAndChildren;
                                    // Lists the IDs that disappear; parent A with child B and
                                    // grandchild C gives A, B, C when children are included, and
                                    // only A otherwise.
                                    var deletedLessonIds = GetNodeLessonIds(selectedNode, includeChildren).ToList();

                                    // Stops the delete if the user declines to close the open
                                    // lesson or closing it fails.
                                    if (!ConfirmAndCloseActiveLessonIfDeleted(deletedLessonIds))
                                    {
                                        return;
                                    }

                                    // Only a description from the loaded course is queued; an
                                    // unsaved addition is not found here, so deleting it needs no
                                    // confirmation on save.
                                    LessonDescription? deleteLD = ldc[CurrentLesson];
                                    if (deleteLD != null)
                                    {
                                        deletedLessonDescriptions.Add(deleteLD);
                                    }

                                    // A dialog result that matches neither action leaves the map
                                    // unchanged.
                                    if (dlg.Action == CourseMapEditorDeleteDialog.DeleteActionTypes.ParentOnly)
                                    {
                                        CME.DeleteItem(false);
                                    }
                                    else if (dlg.Action == CourseMapEditorDeleteDialog.DeleteActionTypes.ParentAndChildren)
                                    {
                                        CME.DeleteItem(true);
                                    }

                                }
                            }
                            else
                            {
                                // A node without children is deleted after a single yes-or-no
                                // confirmation.
                                if (MessageBox.Show("Are you sure you want to delete this lesson? This action cannot be undone.", "Confirm Lesson Deletion",
                                    MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.Yes)
                                {
                                    var deletedLessonIds = GetNodeLessonIds(selectedNode, false).ToList();
                                    if (!ConfirmAndCloseActiveLessonIfDeleted(deletedLessonIds))
                                    {
                                        return;
                                    }

                                    LessonDescription? deleteLD = ldc[CurrentLesson];

                                    if (deleteLD != null)
                                    {
                                        deletedLessonDescriptions.Add(deleteLD);
                                    }


                                    CME.DeleteItem(false);
                                }
                            }

                        }
                        break;

                    case "btnExpandAll":
                        CME.ExpandAll();
                        break;
                    case "btnCollapseAll":
                        CME.CollapseAll();
                        break;
                }

            }
            catch (Exception ex)
            {
                // Any failure in these actions is shown with its message and leaves the map as it
                // was at the point of failure.
                MessageBox.Show(string.Format("Modify Course Map Editor failed.\nError: {0}", ex.Message), "", MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }

        private void OnRequestDescription(object? sender, LessonDescriptionRequestEventArgs? e)
        {
            // Answers CME's description lookups from the unsaved additions, which exist only in
            // memory until saved.
            e!.Description = addedLessonDescriptions[e.LessonID];
        }

        private void OnOpenLessonClick(object? sender, EventArgs e)
        {
            try
            {
                // The save prompt appears only when changes are pending and an item is selected.
                if (IsDataChanged == true && CME.SelectedItem != null)
                {
                    var result = MessageBox.Show("The course has been modified, but not saved.  Would you like to save now?", "Save course",
                        MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);

                    if (result == MessageBoxResult.Cancel) return;

                    // Save(true) opens the lesson from its completion handler, so nothing more
                    // happens here; answering No opens the lesson without saving the course.
                    if (result == MessageBoxResult.Yes)
                    {
                        Save(true);
                        return;
                    }
                }
                OpenSelectedLesson();
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("open the lesson", ex, true);
            }
        }

        /// <summary>
        /// Saves the course map.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnSaveClick(object sender, EventArgs e)
        {
            try
            {
                Save();
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, string.Format("Course Map save failed or cancelled.\n\nError: {0}", ex.Message), "Course Map Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void OnToggleCheckBoxesClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Without a database there are no locks to show.
                if (db == null)
                    return;
                var tb = (ToggleButton)sender;
                // An indeterminate toggle, which gives null, counts as unchecked and hides the
                // checkboxes.
                ShowHideCheckBoxes(tb.IsChecked.GetValueOrDefault());
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("read the course lock status", ex, true);
            }
        }

        /// <summary>
        /// Fires after a lesson is manually checked as a user change
        /// Adds or updates a lesson's checked state as an administrator lock to a dictionary to be used for batch updates.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnTreeViewAfterCheck(object sender, TreeViewEventArgs e)
        {
            try
            {
                //Don't update locks for groups - we don't want to be able to lock an entire group
                if (e.Node.ImageKey == "lesson")
                {
                    // Keyed by node name, so repeated clicks keep only the latest state; checking
                    // and then unchecking the same lesson stores false.
                    _lockChanges.AddOrUpdate(e.Node.Name, e.Node.Checked, (k, v) => e.Node.Checked);
                }
            }
            catch
            { }
        }

        private void OnCheckedMapCountChanged(object? sender, CheckedCourseMapCountChangedEventArgs? e)
        {
            // Marks a lock change so hiding the checkboxes or closing asks about it.
            IsDataChanged = true;
            _currentChanges |= ChangeTypes.LockChange;
        }

        /// <summary>
        /// Resets the tree's auto-scroll offset to the origin when CME finishes loading.
        /// </summary>
        private void OnMapEditorLoad(object? sender, EventArgs? e)
        {
            ((CourseMapEditor)sender!).TreeView.AutoScrollOffset = new System.Drawing.Point(0, 0);
        }

        private void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
            // Starts the background load; the map stays empty until its completion handler runs.
            InitializeCourseMap();
        }

        /// <summary>
        /// If the map has been modified, but not saved - prompt the user to save the course map.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            // A close request during a save is refused so the save completion handler still has a
            // window to report to or close.
            if (_isSaving)
            {
                e.Cancel = true;
                return;
            }

            // Answering No lets the window close and discards the pending edits.
            if (IsDataChanged == true)
            {
                if (MessageBox.Show("The course has been modified, but not saved.  Would you like to save now?", "Save course",
                        MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.Yes)
                {
                    try
                    {
                        // This close is cancelled now and repeated by the save completion handler
                        // through _closeAfterSave.
                        e.Cancel = true;
                        _closeAfterSave = true;
                        Save();
                    }
                    catch (Exception ex)
                    {
                        // A save that fails before its worker starts keeps the window open and
                        // shows why.
                        _closeAfterSave = false;
                        MessageBox.Show(this, "Course Map save failed or cancelled.\n\n" + ex.Message, "Course Map Error",
                            MessageBoxButton.OK, MessageBoxImage.Error);
                    }
                }
            }
        }

        #endregion

        /// <summary>
        /// Loads the course map from the database in the background.
        /// </summary>
        private void InitializeCourseMap()
        {
            // Nothing can be loaded before a database is available.
            if (db == null)
                return;

            BusyMessage = BusyMessages.Loading;
            _busyIndicator.IsBusy = true;

            // RunWorkerAsync returns at once; the completion handler runs later on the UI thread,
            // which turns the busy indicator off.
            using (var worker = new BackgroundWorker())
            {
                worker.DoWork += OnInitializeCourseMapWorkerDoWork;
                worker.RunWorkerCompleted += OnInitializeCourseMapWorkerComplete;
                worker.RunWorkerAsync();
            }
        }

        private void ShowHideCheckBoxes(bool show)
        {
            if (show == true)
            {
                CME.Checkboxes = true;
                //turn off event handling while we initialize locks
                CME.CheckedMapCountChanged -= OnCheckedMapCountChanged;
                // While the handlers are detached, checks made for stored locks are not recorded
                // as user changes.
                CME.TreeView.AfterCheck -= OnTreeViewAfterCheck;

                //get the lesson map
                CourseMap cm = CME.GetMap().GetLinearMap();

                //get all administrator lesson locks
                var locks = db.Locks.GetLocks(cm);
                // Only Administrator locks become checks; items with other lock types stay
                // unchecked.
                foreach (var l in locks)
                {
                    if (l.LockType == LessonLockTypes.Administrator)
                    {
                        CME.CheckItemAndChildren(l.LessonID, false);
                    }
                }

                //reset the event handling
                CME.CheckedMapCountChanged += OnCheckedMapCountChanged;
                // Removing before adding keeps exactly one subscription each, even when this runs
                // twice in a row, as it does after the lock manager.
                CME.TreeView.AfterCheck += OnTreeViewAfterCheck;
            }
            else  //turn off checkboxes and remove any unsaved changes.
            {

                // Hiding with pending lock edits asks first; Cancel turns the toggle back on and
                // keeps the edits.
                if (_currentChanges.HasFlag(ChangeTypes.LockChange))
                {
                    if (MessageBox.Show(this, "You have not saved the changes the locks.  If you proceed these changes will be lost.", "Unsaved Changes",
                            MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.Cancel)
                    {
                        _checkBoxesToggleButton.IsChecked = true;
                        return;
                    }
                    else
                    {
                        CME.Checkboxes = false;
                        CME.CheckedMapCountChanged -= OnCheckedMapCountChanged;
                        CME.TreeView.AfterCheck -= OnTreeViewAfterCheck;
                        _lockChanges.Clear();
                    }
                }
                else
                {
                    // With no lock edits pending, hiding just detaches the handlers and empties
                    // the pending lock map.
                    CME.Checkboxes = false;
                    CME.CheckedMapCountChanged -= OnCheckedMapCountChanged;
                    CME.TreeView.AfterCheck -= OnTreeViewAfterCheck;
                    _lockChanges.Clear();
                }
            }
        }

        /// <summary>
        /// Saves the Course Map to the database.  Also takes care of adding newly created lessons.
        /// </summary>
        /// <param name="openAfterSave"></param>
        /// <exception cref="UnauthorizedAccessException">Thrown when the user is not an Administrator.</exception>
        /// <exception cref="Exception">Thrown when the user cancels a save operation.</exception>
        private void Save(bool openAfterSave = false)
        {
            // Save is refused while another is running, because both would share the same pending
            // collections.
            if (_isSaving)
            {
                throw new InvalidOperationException("A course save is already in progress.");
            }

            try
            {
                // The rights check comes first, so a non-administrator is never asked to confirm
                // deletions.
                if (IsAdministrator == false)
                {
                    throw new UnauthorizedAccessException("Administrator access is required to edit the course.");
                }

                // Confirmation is needed only when at least one stored item was deleted.
                if (deletedLessonDescriptions.Length > 0)
                {
                    var confirmDeleteDialog = new ConfirmLessonDeleteDialog(this);
                    confirmDeleteDialog.ShowDialog();
                    if (confirmDeleteDialog.DialogResult != true)
                    {
                        // The caller's catch shows this message; the pending changes are untouched
                        // so the user can try again.
                        throw new Exception("User Cancelled");
                    }
                }
                // The map is read from CME on the UI thread before the worker starts, since the
                // worker only uses courseDescription.
                courseDescription.Map = CME!.GetMap();

                BusyMessage = BusyMessages.Saving;
                _busyIndicator.IsBusy = true;
                // Set only once every check has passed, so a refused save does not block a later
                // one.
                _isSaving = true;

                using (var worker = new BackgroundWorker())
                {
                    worker.DoWork += OnSaveWorkerDoWork;
                    // The completion handler decides what follows: the plain one may close the
                    // window, the other opens the selected lesson.
                    worker.RunWorkerCompleted += openAfterSave ? OnSaveAndOpenWorkerComplete : OnSaveWorkerComplete;
                    worker.RunWorkerAsync();
                }
            }
            catch (Exception ex)
            {
                // A failure before the worker starts undoes the busy state; callers receive a new
                // Exception carrying only the message.
                _isSaving = false;
                _busyIndicator.IsBusy = false;
                throw new Exception(ex.Message);
            }


        }

        /// <summary>
        /// Opena the lesson selected in the course map editor.
        /// </summary>
        private void OpenSelectedLesson()
        {
            try
            {
                // The course map is read from the database, so an item still unsaved is not
                // opened.
                CourseMap cm = db.Course.GetCourseMap();
                try
                {
                    //if there is a current loaded lesson, check the auto save settings. If autosave isn't set to unloaded or storyboard change, ask to save now
                    if (StateData.Lesson != null && StateData.CanOfferLessonSave() && Properties.Settings.Default.Preferences != null)
                    {
                        // With autosave on storyboard change or lesson close, the open lesson is
                        // saved without asking; any other setting asks first.
                        if (Properties.Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.storyboardChanged || Properties.Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.lessonClosed)
                        {
                            //this won't do anything but is a quick check to see if the lesson is in the database.
                            if (StateData.Database!.Lessons.Exists(StateData.Lesson) && StateData.LessonIsEditable)
                            {
                                // A failed lesson save stops the open so the current lesson's
                                // changes are not dropped.
                                if (!HelperFunctions.SaveLesson(StateData.Lesson))
                                    return;
                            }
                        }
                        else
                        {
                            if (StateData.LessonIsEditable && MessageBox.Show("Your lesson may have unsaved changes.  Would you like to save now?", "Save Lesson",
                                    MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                                if (StateData.Database!.Lessons.Exists(StateData.Lesson))
                                {
                                    if (!HelperFunctions.SaveLesson(StateData.Lesson))
                                        return;
                                }
                        }
                    }

                    // Same test as for selection: the item must be in the saved course map and
                    // stored as a lesson, so groups are never opened.
                    if (cm.Contains(CME.SelectedItem!) && db.Lessons.GetDescription(CME.SelectedItem!, true).LessonType == LessonTypes.Lesson)
                    {

                        LessonLockTypes lockType;
                        // The read-only box chooses a launch lock instead of an edit lock.
                        lockType = chkOpenReadOnly.IsChecked!.Value ? LessonLockTypes.LaunchLesson : LessonLockTypes.EditLesson;
                        LessonLoadResults loadResult = LessonInitializer.LoadLesson(db.Lessons.GetLesson(CME.SelectedItem!), lockType);

                        if (loadResult == LessonLoadResults.Success)
                        {
                            // Cleared so the Closing handler does not offer to save the course.
                            IsDataChanged = false;
                            try
                            {
                                // Setting DialogResult throws InvalidOperationException when the
                                // window was not shown with ShowDialog; the message is shown and
                                // the window closes either way.
                                DialogResult = true;
                            }
                            catch (Exception ex)
                            {
                                MessageBox.Show(ex.Message, " Error");
                            }
                            Close();
                        }
                    }
                }
                catch (System.Xml.XmlException) // Data in the lesson was corrupt and failed XML Validation.  Offer to save a copy for manual repair.
                {
                    // Reached when the lesson's stored data fails XML parsing; the user may export
                    // it for manual repair.
                    LessonDescription ld = CME.Descriptions[CME.SelectedItem!]!;
                    string message = string.Format("The data for the lesson '{0}' is corrupt and failed XML validation.\n\nYou can save a copy of the lesson as a file " +
                        "and attempt to repair it in a text editor.  you can then import the repaired lesson.\n\n" +
                        "Do you want to save a copy of the leson data as a file?", ld!.Title);

                    if (MessageBox.Show(message, "Lesson Load Failed", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.Yes)
                    {
                        var dialog = new SaveFileDialog
                        {
                            Filter = "XML files (*.xml)|*.xml|All files (*.*)|*.*",
                            DefaultExt = ".xml",
                            InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                        };
                        if (dialog.ShowDialog() == true)
                        {
                            // The raw lesson XML is written unchanged to the chosen file.
                            var xml = db.Lessons.GetLessonXML(CME.SelectedItem!);
                            File.WriteAllText(dialog.FileName, xml);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Reports read failures through DatabaseFailure and leaves the window open.
                DatabaseFailure.Report("open the lesson", ex, true);
                return;
            }
        }

        /// <summary>
        /// Returns a LockDescription object that contains information about the lesson lock status of the currently selected lesson.
        /// </summary>
        /// <returns></returns>
        private LockDescription GetLockDescription()
        {
            try
            {
                LockDescription? ld = null;

                if (_selectedLesson == null)
                {
                    ld = new LockDescription();
                }
                else
                {
                    var LessonLocks = db.Locks.GetLocks(_selectedLesson.LessonID);
                    // No selected lesson, no locks, or a null lock list all give an empty
                    // description.
                    if (LessonLocks == null || LessonLocks.Count == 0)
                    {
                        ld = new LockDescription();
                    }
                    else if (LessonLocks.Count > 1)
                    {
                        // More than one lock reports only that fact, without attaching any lock.
                        ld = new LockDescription("Multiple locks exist.");
                    }
                    else if (LessonLocks[0].LockType == LessonLockTypes.Closed)
                    {
                        ld = new LockDescription("This lesson is closed and cannot be edited.", LessonLocks[0]);
                    }
                    else if (LessonLocks[0].LockType == LessonLockTypes.EditLesson)
                    {
                        ld = new LockDescription($"{LessonLocks[0].Username} currently has this lesson locked.", LessonLocks[0]);
                    }
                    else if (LessonLocks[0].LockType == LessonLockTypes.Administrator)
                    {
                        ld = new LockDescription("This lesson has been locked by an administrator.", LessonLocks[0]);
                    }
                }
                // A single lock of a type not matched above leaves ld null.
                return ld;
            }
            catch (Exception ex)
            {
                // Read failures are reported with false as the third argument and replaced by a
                // placeholder description instead of being thrown.
                DatabaseFailure.Report("read the lesson lock status", ex, false);
                return new LockDescription("Lesson lock status is unavailable.");
            }
        }

        /// <summary>
        /// This function is called after any modification to a lesson map in the course editor, becuase there are multiple ways a map can be modified (drag and drop, insert, move, etc) we need to check everything.
        /// Notifies property cahanged for each button whose status could be changed by a lesson map change.
        /// </summary>
        private void UpdateButtonStates()
        {
            // Each property named here depends on CME's selection and move checks, so all are
            // raised together.
            NotifyPropertyChanged("CourseMapCanEdit");
            NotifyPropertyChanged("CourseMapCanMoveUp");
            NotifyPropertyChanged("CourseMapCanMoveDown");
            NotifyPropertyChanged("CourseMapCanIndent");
            NotifyPropertyChanged("CourseMapCanOutdent");
            NotifyPropertyChanged("CourseMapCanDelete");
        }

        private void AddNewLessonOrGroup(string LessonTitle, string LessonIdentifier, LessonTypes Type)
        {
            // The new description goes into both the pending additions and CME's descriptions so
            // the map can show its title before it exists in the database.
            LessonDescription ld = new LessonDescription(LessonTitle, LessonIdentifier, Type);
            addedLessonDescriptions.Add(ld);
            CME.Descriptions.Add(ld);

            LessonDescription? parentId = string.IsNullOrEmpty(CME.SelectedItem) ? null : CME.Descriptions[CME.SelectedItem];
            // A lesson added while a group is selected becomes that group's child; a group, a
            // lesson added beside another lesson, or anything added with no selection goes through
            // AddItem.
            if (Type == LessonTypes.Lesson && parentId != null && parentId.LessonType == LessonTypes.Group)
                CME.AddItemAsChild(ld.LessonID, true);
            else
                CME.AddItem(ld.LessonID, true);

            // Refreshes the map after the item is added so the new entry is shown.
            CME.RefreshMap();
        }

        private static bool IsSqlDeadlock(Exception? exception)
        {
            // Walks the whole InnerException chain, so a deadlock wrapped by other exceptions
            // still counts.
            while (exception != null)
            {
                if (exception is OleDbException oleDbException)
                {
                    foreach (OleDbError sqlError in oleDbException.Errors)
                    {
                        // 1205 is the native error number SQL Server gives a deadlock victim; one
                        // such error anywhere in the collection is enough.
                        if (sqlError.NativeError == 1205)
                        {
                            return true;
                        }
                    }
                }

                exception = exception.InnerException;
            }

            return false;
        }

        private DBCourse.EditorSnapshot ReadCourseSnapshot()
        {
            // Seeded from a new Guid's hash so the retry jitter varies between dialog instances.
            var retryRandom = new Random(Guid.NewGuid().GetHashCode());
            const int maxAttempts = 3;

            // Up to three reads: attempts 0 and 1 may retry, the filter fails on attempt 2 so its
            // exception propagates, and other errors or database types are never retried.
            for (int attempt = 0; ; attempt++)
            {
                try
                {
                    return db.Course.GetEditorSnapshot();
                }
                catch (Exception ex) when (attempt + 1 < maxAttempts && db.DatabaseType == DatabaseTypes.SqlServer && IsSqlDeadlock(ex))
                {
                    // The wait grows with each attempt and adds up to 149 ms of jitter: 200 to 349
                    // ms after the first failure, 400 to 549 ms after the second.
                    CourseLoadRetryDelay(200 * (attempt + 1) + retryRandom.Next(150));
                }
            }
        }

        /// <summary>
        /// Loads the map from the database.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnInitializeCourseMapWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            // A failed validation ends the work with no result and no error, so the completion
            // handler loads nothing and shows no message.
            if (db.Validate(true) == false)
                return;

            try
            {
                e.Result = ReadCourseSnapshot();
            }
            catch (Exception ex)
            {
                // The original exception stays as the inner exception, which the deadlock check
                // and GetBaseException in the completion handler rely on.
                throw new Exception("Could not load the course structure.", ex);
            }
        }

        private void OnInitializeCourseMapWorkerComplete(object? sender, RunWorkerCompletedEventArgs? e)
        {
            _busyIndicator.IsBusy = false;

            if (e!.Error != null || e.Cancelled)
            {
                // Clearing the course makes the map buttons do nothing, and clearing the version
                // keeps a stale one from reaching a later save.
                courseDescription = null!;
                _courseVersion = null;

                if (e.Error != null)
                {
                    DatabaseFailure.Report("load the course structure", e.Error, false);
                }

                // A deadlock that outlasted the retries gets its own message; other errors show
                // the innermost exception's message, and no error means cancellation.
                var errorMessage = e.Error != null && IsSqlDeadlock(e.Error)
                    ? "SQL Server could not finish loading the course structure after three attempts because of conflicting database activity. Close and reopen the Course Editor to try again. If this continues, contact IT."
                    : e.Error?.GetBaseException().Message
                    ?? "Course loading was cancelled.";

                MessageBox.Show(this, errorMessage, "Course Map Error",
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // The map is loaded only when the worker produced a snapshot; a run without a result
            // leaves the previous course in place.
            if (e.Result is DBCourse.EditorSnapshot snapshot)
            {
                courseDescription = snapshot.Course;
                _courseVersion = snapshot.Version;
                CME!.LoadMap(courseDescription.Map, courseDescription.LessonDescriptions);
            }
        }

        /// <summary>
        /// saves the course map and any changes made to lesson locks.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnSaveWorkerDoWork(object? sender, DoWorkEventArgs e)
        {
            // Keys ignore case; a repeated LessonID would make Add throw and fail the save.
            var addedLessons = new Dictionary<string, Lesson>(StringComparer.OrdinalIgnoreCase);
            // Reads the semicolon-separated LessonMaps entry from the General project properties,
            // empty when it is missing.
            string LessonMaps = db.Course.GetProjectProperties().GetPPC("General", new PersistedPropertiesCollection("properties")).GetString("LessonMaps", "");
            foreach (var ld in addedLessonDescriptions)
            {
                // Additions that were later removed from the map are skipped and never written.
                if (courseDescription.Map.Contains(ld.LessonID))
                {
                    Lesson newLesson = new Lesson(ld.Title, ld.Identifier, ld.LessonID, Guid.NewGuid().ToString(), true);

                    // A setting of Intro;Main; yields two maps, Intro and Main, because
                    // RemoveEmptyEntries drops the empty piece after the last semicolon; an empty
                    // setting adds none.
                    foreach (var lm in LessonMaps.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        newLesson.Maps.Add(new LessonMap(lm));
                    }
                    addedLessons.Add(ld.LessonID, newLesson);
                }
            }

            // The course and new lessons are written before any lock changes, and the returned
            // version replaces the one read with the snapshot.
            _courseVersion = db.Course.SaveEditorChanges(_courseVersion, courseDescription, addedLessons);
            // Cleared only after SaveEditorChanges returns; if it throws, the pending edits stay
            // for another try.
            addedLessonDescriptions.Clear();
            modifiedLessonDescriptions.Clear();

            //update admin locks (administrators are allowed to lock/unlock items in the course map even if items have edit locks)
            foreach (var l in _lockChanges)
            {
                string LessonID = l.Key;
                if (l.Value == true)
                {
                    //checkbox was checked - lock the lesson or group
                    if (!db.Locks.HasLock(LessonID, LessonLockTypes.Administrator))
                    {
                        // Checking adds an administrator lock only when none exists, so repeated
                        // saves do not stack locks.
                        db.Locks.AddLock(LessonID, LessonLockTypes.Administrator);
                    }
                }
                else
                {
                    //checkbox was unchecked - unlock the lesson or group
                    if (db.Locks.HasLock(LessonID, LessonLockTypes.Administrator))
                    {
                        // Unchecking removes every administrator lock on the ID.
                        var deletedLessonLocks = db.Locks.GetLocks(LessonID, LessonLockTypes.Administrator);
                        foreach (var dll in deletedLessonLocks)
                        {
                            db.Locks.RemoveLock(dll);
                        }
                    }
                }
            }

            _lockChanges.Clear();

            deletedLessonDescriptions.Clear();
            IsDataChanged = false;
            // Both change bits are cleared; a value of 3, meaning map and lock changes, becomes 0.
            if (_currentChanges.HasFlag(ChangeTypes.MapChange))
                _currentChanges &= ~ChangeTypes.MapChange;
            if (_currentChanges.HasFlag(ChangeTypes.LockChange))
                _currentChanges &= ~ChangeTypes.LockChange;

            e.Result = null;
        }

        /// <summary>
        /// Applies an edited title and identifier to the open lesson after a save.
        /// </summary>
        private void ApplySavedLessonDescription()
        {
            if (_currentLessonChanged && _currentLessonDescription != null)
            {
                // The new text is applied only if that lesson is still open; the flag is reset
                // either way.
                if (StateData.Lesson?.LessonID == _currentLessonDescription.LessonID)
                {
                    StateData.Lesson.Title = _currentLessonDescription.Title;
                    StateData.Lesson.Identifier = _currentLessonDescription.Identifier;
                }
            }
            _currentLessonChanged = false;
        }

        /// <summary>
        /// Returns false after a failure or cancellation, having restored the changed flag and
        /// dropped any pending close so the window stays open with its edits.
        /// </summary>
        private bool CompleteSaveOperation(RunWorkerCompletedEventArgs? e)
        {
            _isSaving = false;
            _busyIndicator.IsBusy = false;

            if (e!.Error != null || e.Cancelled)
            {
                _closeAfterSave = false;
                IsDataChanged = true;
                MessageBox.Show(this, "Course Map save failed or cancelled.\n\n" +
                    (e.Error?.GetBaseException().Message ?? "The save was cancelled."),
                    "Course Map Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs on the UI thread after a save that was not started from the open-lesson prompt.
        /// </summary>
        private void OnSaveWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            if (!CompleteSaveOperation(e))
            {
                return;
            }

            ApplySavedLessonDescription();

            try
            {
                if (e.Result is List<LessonDescription> skippedLessons && skippedLessons.Count > 0)
                {
                    var lessonList = skippedLessons.Select(ld => $"• {ld.Title} ({ld.Identifier})");
                    var message = "The following lessons were not added because they already exist:\n\n" + string.Join("\n", lessonList);

                    MessageBox.Show(this, message, "Duplicate Lessons Skipped", MessageBoxButton.OK, MessageBoxImage.Information);
                }

                // Re-reads the selected lesson from the database so its status reflects the saved
                // state, including lessons created by this save.
                if (!string.IsNullOrEmpty(CME.SelectedItem))
                {
                    SelectedLesson = db.Lessons.GetLesson(CME.SelectedItem);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            try
            {
                // Failures here only warn, because the course itself is already saved.
                Components.ConnectServerManager.UpdateDatabase();
                Components.LiveServerViewer?.Reset();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            CourseModified?.Invoke(this, new EventArgs());

            // Completes a close that the Closing handler cancelled to run this save.
            if (_closeAfterSave)
            {
                _closeAfterSave = false;
                Close();
            }
        }

        /// <summary>
        /// Used when the save was started from the open-lesson prompt; it repeats the plain
        /// handler's steps and then opens the selected lesson.
        /// </summary>
        private void OnSaveAndOpenWorkerComplete(object? sender, RunWorkerCompletedEventArgs e)
        {
            if (!CompleteSaveOperation(e))
            {
                return;
            }

            ApplySavedLessonDescription();

            try
            {
                if (e.Result is List<LessonDescription> skippedLessons && skippedLessons.Count > 0)
                {
                    var lessonList = skippedLessons.Select(ld => $"• {ld.Title} ({ld.Identifier})");
                    var message = "The following lessons were not added because they already exist:\n\n" + string.Join("\n", lessonList);

                    MessageBox.Show(this, message, "Duplicate Lessons Skipped", MessageBoxButton.OK, MessageBoxImage.Information);
                }

                if (!string.IsNullOrEmpty(CME.SelectedItem))
                {
                    SelectedLesson = db.Lessons.GetLesson(CME.SelectedItem);
                }

                try
                {
                    Components.ConnectServerManager.UpdateDatabase();
                    Components.LiveServerViewer?.Reset();
                }
                catch (Exception ex)
                {
                    MessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Warning);
                }

                CourseModified?.Invoke(this, new EventArgs());

                // OpenSelectedLesson closes the window itself when the lesson loads.
                OpenSelectedLesson();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }
        }

        /// <summary>
        /// Closes the editor, discarding any changes when the button reads Cancel.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnCancelOrCloseClick(object sender, RoutedEventArgs? e)
        {
            //did the user make any changes to any lessons?
            if (((Button)sender).Content.ToString()!.ToLower() == "cancel")
            {
                // Clearing the flag first keeps the Closing handler from offering to save, so the
                // edits are discarded.
                IsDataChanged = false;
            }
            Close();
        }

        /// <summary>
        /// Pre-order walk of node names: for A with children B (which has child C) and D it yields
        /// A, B, C, D when children are included, or just A otherwise; a null node yields nothing.
        /// </summary>
        private IEnumerable<string> GetNodeLessonIds(TreeNode? node, bool includeChildren)
        {
            if (node == null)
            {
                yield break;
            }

            yield return node.Name;
            if (!includeChildren)
            {
                yield break;
            }

            foreach (TreeNode child in node.Nodes)
            {
                foreach (var descendantId in GetNodeLessonIds(child, true))
                {
                    yield return descendantId;
                }
            }
        }

        /// <summary>
        /// Returns true when the delete may go ahead: nothing is open, the open lesson is not among
        /// the IDs (compared ignoring case), or the user agreed and the lesson closed.
        /// </summary>
        private bool ConfirmAndCloseActiveLessonIfDeleted(IEnumerable<string> deletedLessonIds)
        {
            if (StateData.Lesson == null)
            {
                return true;
            }

            var activeLessonId = StateData.Lesson.LessonID;
            var deletesActiveLesson = deletedLessonIds.Any(id => string.Equals(id, activeLessonId, StringComparison.OrdinalIgnoreCase));
            if (!deletesActiveLesson)
            {
                return true;
            }

            var confirmation = MessageBox.Show("The lesson you are deleting is currently open. If you continue, the active lesson and storyboard will be closed.\n\nDo you want to continue?",
                "Delete Active Lesson", MessageBoxButton.YesNo, MessageBoxImage.Warning);
            if (confirmation != MessageBoxResult.Yes)
            {
                return false;
            }

            try
            {
                // A close failure is shown and cancels the delete, leaving the lesson open.
                LessonInitializer.CloseLesson();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Close Lesson Error", MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }

            // Cleared because the lesson being deleted can no longer be shown as selected.
            SelectedLesson = null;
            return true;
        }

        /// <summary>
        /// Texts shown in BusyMessage while the course loads or saves.
        /// </summary>
        internal class BusyMessages
        {
            public const string Saving = "Saving. Please wait...";
            public const string Loading = "Loading. Please Wait...";
        }
    }
}
