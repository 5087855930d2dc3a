/*
 * Lets the user pick a lesson from the course map and open it. The map is loaded from
 * StateData.Database into the CME editor, and it is loaded again whenever StateData raises
 * DatabaseChanged. Selecting a map item sets SelectedLesson, whose setter works out the lock
 * status and refreshes the bound summary properties. Opening first saves the current lesson or
 * asks whether to save it, depending on the autosave preference. It then loads the chosen lesson
 * through LessonInitializer with either a read-only or an edit lock, and closes with DialogResult
 * true when the load succeeds.
 */
using Impression.DB;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using ImpressionScribe.Properties;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for OpenLessonDialog.xaml
    /// </summary>
    public partial class OpenLessonDialog : System.Windows.Window, INotifyPropertyChanged
    {
        protected ContentDatabase db;
        protected CourseDescription courseDescription;

        /// <summary>
        /// Looked up by OnRequestDescription when the map editor asks for a lesson description.
        /// </summary>
        protected LessonDescriptionCollection addedLessonDescriptions = new LessonDescriptionCollection();
        protected LessonDescriptionCollection deletedLessonDescriptions = new LessonDescriptionCollection();

        private Lesson _selectedLesson;
        /// <summary>
        /// Its setter raises no PropertyChanged, so OnMapSelectionChanged raises "LessonIsSelected"
        /// itself after changing it.
        /// </summary>
        public bool LessonIsSelected { get; set; }


        /// <summary>
        /// Recomputed by GetLockDescription every time SelectedLesson is assigned and exposed
        /// read-only through CurrentLock.
        /// </summary>
        protected LockDescription _currentLock = new LockDescription();

        public OpenLessonDialog()
        {
            WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;

            InitializeComponent();

            DataContext = this;

            this.CME.LabelStyle = LabelStyles.Title;
            this.CME.TreeView.ShowLines = true;

            // The handler is removed when the window closes; removing a new delegate for the same
            // instance method works because delegates compare equal by target and method.
            StateData.DatabaseChanged += new EventHandler(OnDatabaseChanged);
            Closed += (s, e) => StateData.DatabaseChanged -= new EventHandler(OnDatabaseChanged);
            db = StateData.Database;

            InitializeCourseMap();

            CME.DescriptionRequest += OnRequestDescription;
            CME.SelectionChanged += OnMapSelectionChanged;
            CME.MapChanged += OnMapChanged;

        }

        /// <summary>
        /// The setter also refreshes the lock description and raises change events for the
        /// properties derived from the lesson, so assigning the current value again is a way to
        /// refresh them all.
        /// </summary>
        public Lesson SelectedLesson
        {
            get { return _selectedLesson; }
            set
            {
                _selectedLesson = value;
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
                string last_modified = "";

                if (_selectedLesson == null)
                    return last_modified;

                // Returns the stored LastModified string as it is, or an empty string when no
                // lesson is selected or the key is absent.
                last_modified = _selectedLesson.Properties.GetString("LastModified", ""); ;

                return last_modified;
            }
        }

        public int SelectedLessonStoryboardNum
        {
            get
            {
                int num_storyboards = 0;

                if (_selectedLesson == null)
                    return num_storyboards;

                // Adds up Length over the lesson's Maps, e.g. two entries of length 3 and 5 give
                // 8; with no lesson selected it returns 0.
                foreach (var interval in _selectedLesson.Maps)
                {
                    num_storyboards += interval.Length;
                }

                return num_storyboards;
            }
        }

        public LockDescription CurrentLock
        {
            get { return _currentLock; }
        }



        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }





        /// <summary>
        /// Initializes course map from database or from scratch
        /// </summary>
        private void InitializeCourseMap()
        {
            try
            {
                if (db == null)
                    return;

                CourseMap map = db.Course.GetCourseMap();
                courseDescription = db.Course.GetCourseDescription();
                // Hands the map and the course's lesson descriptions to the editor; if db is null
                // the map is left as it was.
                this.CME.LoadMap(map, courseDescription.LessonDescriptions);
            }
            catch (Exception ex)
            {
                // Any failure while reading the course is reported through DatabaseFailure instead
                // of being thrown out of the constructor or the DatabaseChanged handler.
                DatabaseFailure.Report("load the course map", ex);
            }
        }

        /// <summary>
        /// Event called when a new database has been loaded
        /// </summary>
        private void OnDatabaseChanged(object sender, EventArgs e)
        {
            db = StateData.Database;
            InitializeCourseMap();
        }

        private void OnLaunchLockManagerClick(object sender, RoutedEventArgs e)
        {
            try
            {
                LockManagerDialog d = new LockManagerDialog(_selectedLesson, "", this);
                d.ShowDialog();
                if (d.DialogResult == true)
                {
                    // Assigning the property to itself re-reads the lock status after the lock
                    // manager may have changed it.
                    this.SelectedLesson = this.SelectedLesson;
                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("open the lesson lock manager", ex);
            }
        }

        private void OnMapSelectionChanged(object sender, EventArgs e)
        {
            try
            {
                CourseMapEditor map = sender as CourseMapEditor;
                CourseMap cmap = db.Course.GetCourseMap();

                var lessonDesc = CME.Descriptions[map.SelectedItem];
                // LessonIsSelected comes from the editor's own descriptions, while the lesson
                // itself is loaded only if the database's course map also contains the item and
                // records it as a lesson.
                LessonIsSelected = (lessonDesc != null && lessonDesc.LessonType == LessonTypes.Lesson);

                if (cmap.Contains(map.SelectedItem) && db.Lessons.GetDescription(map.SelectedItem).LessonType == LessonTypes.Lesson)
                {
                    this.SelectedLesson = db.Lessons.GetLesson(map.SelectedItem);
                }
                else
                {
                    this.SelectedLesson = null;
                }

                NotifyPropertyChanged("LessonIsSelected");
            }
            catch (Exception ex)
            {
                // On any failure the selection is cleared, so the open button and the lock display
                // do not show a stale lesson.
                LessonIsSelected = false;
                this.SelectedLesson = null;
                NotifyPropertyChanged("LessonIsSelected");

                DatabaseFailure.Report("read the selected lesson", ex);
            }
        }

        private void OnNavigateToCourseEditor(object sender, RoutedEventArgs e)
        {
            // This dialog is closed before the course editor is shown modally, so it does not
            // return to this dialog afterwards.
            this.Close();
            CourseEditorDialog dlg = new CourseEditorDialog();
            dlg.ShowDialog();
        }

        private void OnMapChanged(object sender, EventArgs e)
        {
        }

        private void OnRequestDescription(object sender, LessonDescriptionRequestEventArgs e)
        {
            // Answers the map editor's request for a lesson's description from the locally added
            // descriptions.
            e.Description = this.addedLessonDescriptions[e.LessonID];
        }

        private void OnOpenLessonClick(object sender, EventArgs e)
        {
            try
            {
                // Check for required info
                if (SelectedLesson == null)
                    return;

                // Check that the map item is a lesson
                if (db.Course.GetCourseMap().Contains(CME.SelectedItem) && db.Lessons.GetDescription(CME.SelectedItem).LessonType == LessonTypes.Lesson)
                {

                    // There is an open lesson, so save if required
                    if (StateData.Lesson != null && StateData.CanOfferLessonSave() && Settings.Default.Preferences != null)
                    {
                        // With these autosave settings the current lesson is saved without asking,
                        // but only if it already exists in the database and is editable; a failed
                        // save cancels the open.
                        if (Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.storyboardChanged ||  Settings.Default.Preferences.AutosaveFrequency == AutoSaveOptions.lessonClosed)
                        {

                            if (StateData.Database.Lessons.Exists(StateData.Lesson) && StateData.LessonIsEditable)
                            {
                                if (!HelperFunctions.SaveLesson(StateData.Lesson))
                                    return;
                            }

                        }
                        else
                        {
                            // Otherwise the user is asked; No continues without saving, and Yes
                            // saves only when the lesson exists in the database, cancelling the
                            // open if that save fails.
                            if (StateData.LessonIsEditable && MessageBox.Show("Your lesson may have unsaved changes.  Would you like to save now?", "Save Lesson", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                            {
                                if (StateData.Database.Lessons.Exists(StateData.Lesson) && !HelperFunctions.SaveLesson(StateData.Lesson))
                                    return;
                            }
                        }
                        
                    }

                    // Select the right load option
                    LessonLockTypes option = chkOpenReadOnly.IsChecked.Value ? LessonLockTypes.ReadOnly : LessonLockTypes.EditLesson;

                    // The lesson is read again from the database by the map's selected item; if
                    // loading does not return Success the dialog stays open.
                    if (LessonInitializer.LoadLesson(db.Lessons.GetLesson(CME.SelectedItem), option) == LessonLoadResults.Success)
                    {
                        try
                        {
                            // WPF throws when DialogResult is set on a window that was not opened
                            // with ShowDialog, so the error is shown and the window is closed
                            // anyway.
                            this.DialogResult = true;
                        }
                        catch (Exception ex)
                        {
                            System.Windows.MessageBox.Show(ex.Message, " Error");
                        }
                        this.Close();
                    }

                }
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("open the lesson", ex);
            }
        }

        /// <summary>
        /// No lesson, or a lesson without an edit lock, gives an empty LockDescription. More than
        /// one lock gives a single "multiple" message. Otherwise the one lock's user name is named
        /// and the lock is passed along. A failure while reading the locks gives a "status
        /// unavailable" description, so a LockDescription is returned in every case.
        /// </summary>
        private LockDescription GetLockDescription()
        {
            try
            {
                LockDescription result = null;

                if (_selectedLesson == null)
                {
                    result = new LockDescription();
                }
                else
                {
                    if (db.Locks.HasLock(_selectedLesson.LessonID, LessonLockTypes.EditLesson))
                    {
                        ReadOnlyCollection<DBLock> locks = db.Locks.GetLocks(_selectedLesson.LessonID);
                        if (locks.Count > 1)
                        {
                            result = new LockDescription("Multiple locks exist.");
                        }
                        else
                        {
                            result = new LockDescription(String.Format("{0} currently has this lesson locked.", locks[0].Username), locks[0]);
                        }
                    }
                    else
                    {
                        result = new LockDescription();
                    }
                }

                return result;

            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("read the lesson lock status", ex, false);
                return new LockDescription("Lesson lock status is unavailable.");
            }
        }

    }
}
