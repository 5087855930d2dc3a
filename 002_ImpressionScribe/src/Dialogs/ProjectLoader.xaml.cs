using Fluent;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for ProjectLoader.xaml
    /// </summary>
    //
    //  Flow of this dialog:
    //  1) Show the dialog window modeless
    //  2) Call the LoadAsync method to begin the loading.  This method starts another async task which performs the load aynchronously
    //      while updating the dialog through the existing event handlers provided by the related methods of the dialog.
    //  3) If the load results in loading the most recent lessone, hide the dialog when that starts to load
    //  etc.
    public partial class ProjectLoader : Window, INotifyPropertyChanged
    {
        public enum ProjectLoadTypes { User, Auto, New, Unknown };
        /// <summary>
        /// This is static, so the last constructor that sets it applies to every later load. The
        /// two shorter constructors leave the previous value in place.
        /// </summary>
        public static ProjectLoadTypes ProjectLoadType = ProjectLoadTypes.Unknown;

        protected ReferenceManager _referenceManager;
        protected bool _hasErrors;
        protected bool _projectLoading;
        private bool _loadAbandoned;

        #region Operational Class
        /// <summary>
        /// Forcibly end the load.  This doesn't clean up any open connections or unwind
        /// the load, so should be avoided.
        /// </summary>
        /// <param name="e"></param>
        protected override void OnClosed(EventArgs e)
        {
            //Canceling any ongoing activity
            _loadAbandoned = true;

            base.OnClosed(e);
        }

        protected ObservableCollection<MessageItem> _loadMessages = new ObservableCollection<MessageItem>();
        protected ProjectLoadResults _projectLoadResults = ProjectLoadResults.Unknown;

        /// <summary>
        /// This makes the Visual Designer work.
        /// </summary>
        public ProjectLoader()
        {
            //Connfigure the window
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Owner must be set before the window is shown; CenterOwner depends on it. This needs
            // Application.Current.MainWindow to exist.
            Owner = Application.Current.MainWindow;
            InitializeComponent();
            this.DataContext = this;
        }

        public ProjectLoader(ReferenceManager referenceManager)
        {
            //Connfigure the window
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;
            InitializeComponent();
            this.DataContext = this;

            //Configure the load
            _referenceManager = referenceManager;
        }

        public ProjectLoader(ReferenceManager referenceManager, ProjectLoadTypes projectLoadType)
        {
            //Set the static
            ProjectLoadType = projectLoadType;

            //Connfigure the window
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;
            InitializeComponent();
            this.DataContext = this;

            //Configure the load
            _referenceManager = referenceManager;
        }
        #endregion

        #region Public Properties
        public bool ProjectLoading
        {
            get
            {
                return _projectLoading;
            }
            set
            {
                _projectLoading = value;

                NotifyPropertyChanged("ProjectLoading");
            }
        }

        /// <summary>
        /// This is true while the project is loading and the load has not been abandoned.
        /// </summary>
        public bool CanShowProgress
             => ProjectLoading & !_loadAbandoned;

        /// <summary>
        /// The result of trying to load the project.
        /// </summary>
        public ProjectLoadResults ProjectLoadResult => _projectLoadResults;

        /// <summary>
        /// A list of message items which can be displayed the view.
        /// </summary>
        public ObservableCollection<MessageItem> LoadMessages
        {
            get { return _loadMessages; }
            set { _loadMessages = value; NotifyPropertyChanged("LoadMessages"); }
        }

        /// <summary>
        /// Informs the caller if any errors are encounted while loading the project.
        /// </summary>
        public bool HasErrors
        {
            get { return _hasErrors; }
            set { _hasErrors = value; NotifyPropertyChanged("HasErrors"); }
        }

        /// <summary>
        /// A new bitmap is created on every read of this property.
        /// </summary>
        public BitmapSource ErrorIcon => Imaging.CreateBitmapSourceFromHIcon(System.Drawing.SystemIcons.Error.Handle, System.Windows.Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());


        #endregion

        #region NotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #endregion

        #region Public Methods
        public void OnWindowLoaded(object sender, RoutedEventArgs e)
        {
        }

        private void OnCloseClicked(object sender, RoutedEventArgs e)
        {
            Close();
        }

        /// <summary>
        /// This launches the project load task, which if fully successful will also undertake getting the 
        /// most recent lesson loaded and if so desired, will open that most recent lesson for immediate
        /// editing.
        /// 
        /// Caller may use the ProjectLoadResults to determine if the load of the ltemplates, etc, was successful
        ///         
        /// </summary>
        /// <returns>Success or failure of the total project, not necessarily of the loading or opening the most recent lesson</returns>
        public async Task<ProjectLoadResults> LoadAsync()
        {
            try
            {
                // The stored result backs ProjectLoadResult, so callers can read it after the
                // await. The finally resets ProjectLoading even when the load throws.
                _projectLoadResults = await LoadProjectAsync();

                return _projectLoadResults;
            }
            finally
            {
                ProjectLoading = false;
            }
        }

        /// <summary>
        /// This function operates by maintaining existing execution context (where it was called)
        /// but spawning a thread to load the most recent lesson.  By doing so, the initial set errors =false and 
        /// is loading = true are completed immediately in the callers context.
        /// </summary>
        /// <returns></returns>
        private async Task<ProjectLoadResults> LoadProjectAsync()
        {
            try
            {
                HasErrors = false;
                ProjectLoading = true;

                // With no database there is nothing to load; no message is logged and HasErrors
                // stays false.
                if (!StateData.HasDatabase) return ProjectLoadResults.Failed;

                var projectProperties = ProjectProperties.General;

                var detokenizer = new Detokenizer(StateData.Database);
                // The project folder is set before the templates load. With no stored
                // "ProjectRoot" the detokenizer gets an empty string.
                SystemDefaults.PROJECT_FOLDER = detokenizer.DetokenizePath(projectProperties.GetString("ProjectRoot", ""));

                // Templates from any previous project are purged before the new ones load, so the
                // message log only covers this project.
                LayoutManager.Purge();

                //We're going to start loading templates; subscribe to the message event so the load results
                //show up in the message log.
                void onMessage(object sender, TemplateLoadMesssageChangedEventArgs e)
                {
                    if (e.MessageType == LayoutManager.TemplateLoadMessageType.Error)
                    {
                        HasErrors = true;
                        UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Error, Text = e.Message });
                    }
                    else
                    {
                        UpdateMessageLog(new MessageItem() { Type = e.MessageType, Text = e.Message });
                    }
                }
                // A local function is used so the same delegate instance can be removed in the
                // finally below. A lambda written twice would not unsubscribe.
                LayoutManager.LoadMessage += onMessage;



                try
                {
                    // The handler must be attached before this call and removed after it, so
                    // template messages from later loads do not land in this dialog's log.
                    ProjectProperties.Ready(); //Yeah, this actually loads the templates
                }
                finally
                {
                    LayoutManager.LoadMessage -= onMessage;
                }

                //We're done loading.  Without a reference manager there is no lesson to open.
                if (_referenceManager == null)
                    return ProjectLoadResults.Success;

                var database = StateData.Database;

                //Try to load the lesson ID of the most recently used lesson
                var recent = _referenceManager.GetLessonReferences(database, false).FirstOrDefault();

                if (recent is not null) LoadingInfo.Tasks.Add("Loading the most recent lesson...");
                var lessonRecent = recent is null
                    ? null
                    : await Task.Run(() => database.Lessons.GetLesson(recent.LessonID));

                //Allow error return, including conditional return if the load was 
                //undone or cleared (i.e. manually close during the editor load)
                if (_loadAbandoned || database != StateData.Database)
                    return ProjectLoadResults.Canceled;

                ProjectLoading = false;
                Hide();

                if (lessonRecent != null)
                {
                    Hide();
                    if (ProjectLoadType == ProjectLoadTypes.User)
                    {
                        //Give the user an option here, because this is not an automatic direct action (from a command e.g. Ctrl+O)
                        if (Xceed.Wpf.Toolkit.MessageBox.Show(Application.Current.MainWindow, "Would you like to load the most recently used lesson in this project?", "Load Lesson", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Message, Text = $"Loading most recent lesson" });

                            switch (LoadRecentLesson(lessonRecent))
                            {
                                case LessonLoadResults.Failed:
                                    UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Error, Text = "Could not load most recent lesson" });
                                    break;

                                case LessonLoadResults.Canceled:
                                    UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Message, Text = "User canceled loading most recent lesson." });
                                    break;
                            }
                        }
                    }

                    //Automatically load the most recent lesson
                    else
                    {
                        UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Message, Text = $"Loading most recent lesson" });

                        switch (LoadRecentLesson(lessonRecent))
                        {
                            case LessonLoadResults.Failed:
                                UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Error, Text = "Could not load most recent lesson" });
                                break;

                            case LessonLoadResults.Canceled:
                                UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Message, Text = "User canceled loading most recent lesson." });
                                break;
                        }
                    }
                }

                // Template errors do not fail the load; they only downgrade Success to
                // SuccessWithErrors. A failed or canceled lesson open also logs an error and
                // counts here.
                if (HasErrors == true)
                    return ProjectLoadResults.SuccessWithErrors;

                return ProjectLoadResults.Success;
            }
            catch (Exception ex)
            {
                // Any exception in the whole load, not only in the lesson open, is reported
                // through this catch and ends as Failed.
                HasErrors = true;
                UpdateMessageLog(new MessageItem() { Type = LayoutManager.TemplateLoadMessageType.Error, Text = $"Could not open the recent lesson: {ex.GetBaseException().Message}" });
                DatabaseFailure.Report("load the recent lesson", ex, false);
                return ProjectLoadResults.Failed;
            }
        }

        private LessonLoadResults LoadRecentLesson(Lesson lesson)
        {
            //Remove the dialog and actually invoke the new lesson load.
            ProjectLoading = false;
            Hide();

            return LessonInitializer.LoadLesson(lesson, LessonLockTypes.EditLesson);
        }

        /// <summary>
        /// Updates the message log and also sets form level binding values intended to be used as trigger 
        /// animations in the GUI
        /// </summary>
        /// <param name="messageItem">The message item.</param>
        protected void UpdateMessageLog(MessageItem messageItem)
        {
            //Default message is a new list, this is to facilitate the push to GUI
            if (messageItem.Type == LayoutManager.TemplateLoadMessageType.Error)
                HasErrors = true;

            // A new collection is built and assigned so the LoadMessages setter raises
            // PropertyChanged and the view rebinds. Adding to the existing collection would skip
            // that notification.
            var temp = new List<MessageItem>(LoadMessages);
            temp.Add(messageItem);
            LoadMessages = new ObservableCollection<MessageItem>(temp);
        }

        #endregion
    }

    /// <summary>
    /// A single entry of the load message log.
    /// </summary>
    public class MessageItem
    {
        public LayoutManager.TemplateLoadMessageType Type { get; set; }
        public string Text { get; set; }
    }

}
