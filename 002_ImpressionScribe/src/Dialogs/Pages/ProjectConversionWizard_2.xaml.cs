/*
 * Runs and displays the two-stage project conversion. Loading the page starts
 * TemplateLayoutConverter, whose events add progress lines and record each converted storyboard's
 * title and layout in the queue shared with the wizard. When the layout stage ends, an existing
 * project saves its properties and starts StoryboardDataConverter, while a new project finishes at
 * once. Both routes end in OnCourseDataConversionComplete, which writes the outcome and any
 * problems onto the parent wizard. Progress lines are held in ConcurrentQueue collections, which
 * raise no change events of their own, so each handler raises PropertyChanged by hand after
 * enqueueing.
 */
using Impression.Editors.DataEditors;
using Impression.Persistence;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using DB = Impression.DB;
using Scribe = ImpressionScribe;
using System.ComponentModel;


namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ProjectConversionWizard_2.xaml
    /// </summary>
    public partial class ProjectConversionWizard_2 : Page, INotifyPropertyChanged
    {
        private TemplateLayoutConverter _templateConverter;
        private DB.ContentDatabase _database;
        private PersistedPropertiesCollection _projectProps;
        private ConcurrentQueue<ConvertedStoryboardInfo> _convertedStoryboards;
        private bool _conversionStarted;
        private bool _conversionComplete;
        private ProjectConversionWizard _parent;

        #region Properties
        /// <summary>
        /// Per-storyboard results listed on the page. These are separate from the shared
        /// _convertedStoryboards queue, which carries layouts into the data stage.
        /// </summary>
        private ConcurrentQueue<CompletedStoryboard> _completedStoryboards = new ConcurrentQueue<CompletedStoryboard>();
        private ConcurrentQueue<string> _conversionStatus = new ConcurrentQueue<string>();
        public ConcurrentQueue<string> ConversionStatus
        {
            get { return _conversionStatus; }
            set { _conversionStatus = value; NotifyPropertyChanged("ConversionStatus"); }
        }
        private string _loadingMessage = string.Empty;
        public string LoadingMessage
        {
            get { return _loadingMessage; }
            set { _loadingMessage = value; NotifyPropertyChanged("LoadingMessage"); }
        }
        public bool ConversionStarted
        {
            get { return _conversionStarted; }
            set { _conversionStarted = value; NotifyPropertyChanged("ConversionStarted"); }
        }
        public bool ConversionComplete
        {
            get { return _conversionComplete; }
            set { _conversionComplete = value; NotifyPropertyChanged("ConversionComplete"); }
        }

        public ConcurrentQueue<CompletedStoryboard> CompletedStoryboards
        {
            get { return _completedStoryboards; }
            set { _completedStoryboards = value; NotifyPropertyChanged("CompletedStoryboards"); }
        }
        #endregion



        #region INotifyPropertyChanged Implementations
        public event PropertyChangedEventHandler? PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }
        #endregion

        

        public ProjectConversionWizard_2(PersistedPropertiesCollection projectProps, ConcurrentQueue<ConvertedStoryboardInfo> convertedStoryboards, ProjectConversionWizard parent)
        {
            InitializeComponent();
            DataContext = this;

            this._convertedStoryboards = convertedStoryboards;
            this._projectProps = projectProps;

            // Set the parent here.
            this._parent = parent;

            // Set up the project conversion
            this._templateConverter = new TemplateLayoutConverter(this._projectProps);
            // Both constructors wire the same three handlers. The start handler feeds the status
            // list, the complete handler feeds both result queues, and the database handler starts
            // the second stage.
            this._templateConverter.StoryboardLayoutConversionStart += new Scribe.StoryboardLayoutConversionStartEventHandler(OnStoryboardConversionStart);
            this._templateConverter.StoryboardLayoutConversionComplete += new Scribe.StoryboardLayoutConversionCompleteEventHandler(OnStoryboardLayoutConversionComplete);
            this._templateConverter.DatabaseConversionComplete += new Scribe.DatabaseConversionCompleteEventHandler(OnDatabaseConversioncomplete);
        }

        public ProjectConversionWizard_2(DB.ContentDatabase db, ConcurrentQueue<ConvertedStoryboardInfo> convertedStoryboards, ProjectConversionWizard parent)
        {
            InitializeComponent();
            DataContext = this;

            this._convertedStoryboards = convertedStoryboards;
            this._database = db;
            // Unlike the other constructor, this one keeps the database, which later decides
            // whether storyboard data is converted as well.
            this._projectProps = _database.Course.GetProjectProperties();

            // Set the parent here.
            this._parent = parent;

            // Set up the project conversion
            this._templateConverter = new TemplateLayoutConverter(this._projectProps);
            this._templateConverter.StoryboardLayoutConversionStart += new Scribe.StoryboardLayoutConversionStartEventHandler(OnStoryboardConversionStart);
            this._templateConverter.StoryboardLayoutConversionComplete += new Scribe.StoryboardLayoutConversionCompleteEventHandler(OnStoryboardLayoutConversionComplete);
            this._templateConverter.DatabaseConversionComplete += new Scribe.DatabaseConversionCompleteEventHandler(OnDatabaseConversioncomplete);



        }

        #region Event Listeners
        private void OnPageLoaded(object sender, RoutedEventArgs e)
        {
            // Remove the back entry to prevent going back to the project creator/updater.
            NavigationService.RemoveBackEntry();
            // Conversion starts as soon as the page loads, without waiting for the Start button.
            StartConversion();
        }

        public void OnStoryboardConversionStart(object sender, StoryboardLayoutConversionStartEventArgs e)
        {
            // Each line reads as the action, a colon, then the storyboard title.
            this._conversionStatus.Enqueue(e.Action + ": " + e.StoryboardTitle);
            NotifyPropertyChanged("ConversionStatus");
        }

        public void OnStoryboardLayoutConversionComplete(object sender, StoryboardLayoutConversionCompleteEventArgs e)
        {
            _completedStoryboards.Enqueue(new CompletedStoryboard(e.StoryboardTitle, e.Status.ToString()));
            // Recorded for the data stage: OnDatabaseConversioncomplete reads these title and
            // layout pairs to find each layout's category.
            _convertedStoryboards.Enqueue(new ConvertedStoryboardInfo(e.StoryboardTitle, e.Layout));

            LoadingMessage = "Storyboard type conversion complete.";

            NotifyPropertyChanged("CompletedStoryboards");

        }

        public void OnDatabaseConversioncomplete(object sender, EventArgs e)
        {
            // The sbTypeSpecific entry is removed before the properties are saved below.
            _projectProps.Remove("sbTypeSpecific");

            ConversionStatus.Enqueue("Storyboard layout conversion complete.");
            NotifyPropertyChanged("ConversionStatus");

            // Save the project properties for an existing project
            if (_database != null)
            {
                // If this is an existing project, convert the storyboard data before continuing.
                try
                {
                    if (_projectProps != null)
                    {
                        _database.Course.SaveProjectProperties(_projectProps);
                    }

                    ConversionStatus.Enqueue("Storyboard data conversion started.");
                    NotifyPropertyChanged("ConversionStatus");
                    LoadingMessage = "Storyboard data conversion started.";

                    // Build a layout name -> category map from the converted storyboards so the conversion can
                    // preserve each storyboard's category while it rewrites the rest.
                    var layoutCategories = new System.Collections.Generic.Dictionary<string, StoryboardCategories>(StringComparer.OrdinalIgnoreCase);
                    foreach (ConvertedStoryboardInfo info in _convertedStoryboards)
                    {
                        // Entries without a name or layout are skipped. A repeated name, matched
                        // ignoring case, keeps the category of the last entry; for example, "Quiz"
                        // followed by "quiz" leaves one key holding the second entry's category.
                        if (!string.IsNullOrEmpty(info.Name) && !string.IsNullOrEmpty(info.Layout))
                        {
                            layoutCategories[info.Name] = new LayoutDefinition(info.Name, info.Layout, null).Category;
                        }
                    }

                    Scribe.StoryboardDataConverter converter = new Scribe.StoryboardDataConverter(_database, layoutCategories);
                    converter.StoryboardDataConversionStatus += new Scribe.StoryboardDataConversionStatusEventHandler(OnStoryboardDataConversionStatus);
                    converter.CourseDataConversionComplete += new Scribe.StoryboardDataConversionCompleteEventHandler(OnCourseDataConversionComplete);
                    // Completion arrives through OnCourseDataConversionComplete, the same handler
                    // the failure path and the new-project path call directly.
                    converter.BeginConversion();
                }
                catch (Exception ex)
                {
                    // A failure while saving or starting the data stage becomes an unsuccessful
                    // completion, so the page still finishes and the parent records the message as
                    // a problem.
                    OnCourseDataConversionComplete(this, new Scribe.StoryboardDataConversionCompleteEventArgs(false, new System.Collections.Generic.List<string>() { "The conversion stopped: " + ex.Message }));
                }
            }
            else
            {
                // A new project has no storyboard data to convert, so the conversion ends here,
                // through the normal completion path.
                OnCourseDataConversionComplete(this, new Scribe.StoryboardDataConversionCompleteEventArgs(true, new System.Collections.Generic.List<string>()));
            }
        }

        /// <summary>
        /// Example: a NumberComplete of 42 shows "Storyboards converted : 42".
        /// </summary>
        public void OnStoryboardDataConversionStatus(object sender, Scribe.StoryboardConversionStatusEventArgs e)
        {
            // Don't queue status updates here, just update the message so we don't flush the memory
            LoadingMessage = "Storyboards converted : " + e.NumberComplete.ToString();
        }

        public void OnCourseDataConversionComplete(object sender, Scribe.StoryboardDataConversionCompleteEventArgs e)
        {

            // Copying into a new queue means the PropertyChanged raised below hands bindings a
            // different object from the one they already hold.
            _conversionStatus = new ConcurrentQueue<string>(_conversionStatus);
            if (e.Success)
            {
                _conversionStatus.Enqueue("Storyboard data conversion complete.");
                _conversionStatus.Enqueue("Conversion complete.");
                LoadingMessage = "Conversion complete.";
                // The outcome is recorded on the parent wizard; OnCloseClicked also reads Success
                // to choose the value passed when navigating away.
                _parent.Success = true;
            }
            else
            {
                // Update the text
                foreach (string problem in e.Problems)
                {
                    _conversionStatus.Enqueue(problem);
                }
                _conversionStatus.Enqueue("Conversion failed.");
                LoadingMessage = "Conversion failed.";
                _parent.Success = false;
                _parent.Failed = true;
                // The parent's problem list receives the same messages that were just queued for
                // display.
                _parent.Problems.AddRange(e.Problems);
            }

            NotifyPropertyChanged("ConversionStatus");

            ConversionComplete = true;
            // Clears the busy indicator that StartConversion set.
            _busyIndicator.IsBusy = false;
        }

        #endregion


        #region Region 2: Conversion Start/Stop Events
        /// <summary>
        /// Shared by page load and the Start button. It marks the page busy and started, and queues
        /// the opening status line, before asking the layout converter to begin.
        /// </summary>
        private void StartConversion()
        {
            _busyIndicator.IsBusy = true;
            ConversionStarted = true;
            
            ConversionStatus.Enqueue("Storyboard layout conversion started.");
            NotifyPropertyChanged("ConversionStatus");

            _templateConverter.BeginConversion();
        }
        #endregion

        #region Region 3: Button Events
        void OnStartConversionClicked(object sender, RoutedEventArgs e)
        {
            // Start the conversion....
            StartConversion();
        }
        public void OnCloseClicked(object sender, EventArgs e)
        {

            // A new project, which has no database, always closes with true; an existing project
            // closes with true only if the conversion succeeded.
            if (_database == null || _parent.Success)
                NavigationService.Navigate(ProjectConversionWizard.EndWizardSignal, true);
            else
                NavigationService.Navigate(ProjectConversionWizard.EndWizardSignal, false);
        }
        #endregion

       

        /// <summary>
        /// Offset and scrollable height are compared exactly, so only an exact match counts as
        /// being at the bottom.
        /// </summary>
        private void OnItemsControlSizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Keep following the end while the view is scrolled to the bottom
            if (_scrollViewer.VerticalOffset == _scrollViewer.ScrollableHeight)
            {
                _scrollViewer.ScrollToEnd();
            }
        }
    }
}
