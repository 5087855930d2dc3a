/*
 * First page of the lesson packaging wizard. It proposes an export folder and, on Continue, makes
 * sure the folder exists before moving to the second page with the database, lesson and folder.
 * The starting folder is the project's export RootPath, with its tokens resolved for this lesson.
 * The page is its own data context and raises change notices for ExportFolder, so edits to the
 * folder reach the Continue check.
 */
using Impression.DB;
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs.Pages
{
    public partial class PackageLessonWizard_1 : Page, INotifyPropertyChanged
    {
        private ContentDatabase _db;
        private Impression.Persistence.Lesson _lesson;
        private string _exportFolder = string.Empty;

        public PackageLessonWizard_1(ContentDatabase db, Impression.Persistence.Lesson lesson)
        {
            InitializeComponent();
            this.DataContext = this;
            ShowsNavigationUI = false;
            _db = db;
            _lesson = lesson;

            Impression.Components.Detokenizer d = new Impression.Components.Detokenizer(lesson.LessonID, db);
            // RootPath falls back to an empty string when the collection lacks it. The detokenized
            // result becomes the initial folder.
            Impression.Persistence.PersistedPropertiesCollection ppc = db.Course.GetProjectProperties().GetPPC("export", new Impression.Persistence.PersistedPropertiesCollection("properties"));
            this.ExportFolder = d.DetokenizePath(ppc.GetString("RootPath", ""));
        }
        public string ExportFolder
        {
            get
            {
                return _exportFolder;
            }
            set
            {
                _exportFolder = value;
                this.NotifyPropertyChanged("ExportFolder");
            }
        }
        /// <summary>
        /// The empty delegate lets NotifyPropertyChanged raise the event even when nothing has
        /// subscribed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged = delegate { };
        protected void NotifyPropertyChanged(String info)
        {
            PropertyChanged(this, new PropertyChangedEventArgs(info));
        }
        private void OnContinueClick(object sender, RoutedEventArgs e)
        {
            // An existing folder goes straight to page two. Otherwise the user must agree to
            // create it first.
            if (Directory.Exists(_exportFolder))
            {
                this.NavigationService.Navigate(
                    new PackageLessonWizard_2(_db, _lesson, _exportFolder));
            }
            else
            {
                var result = MessageBox.Show(string.Format("{0}\n\nThis folder does not exist.\nAre you sure you want to create it?", _exportFolder),
                    "Folder not found", MessageBoxButton.YesNo, MessageBoxImage.Question);

                // Answering No leaves the user on this page to change the folder.
                if(result != MessageBoxResult.Yes) { return; }


                try
                {
                    Directory.CreateDirectory(_exportFolder);

                    this.NavigationService.Navigate(
                        new PackageLessonWizard_2(_db, _lesson, _exportFolder));
                }
                catch (Exception ex)
                {
                    // If creation fails, for example on an empty or invalid path, the full
                    // exception is shown and the user stays on this page.
                    MessageBox.Show(string.Format("{0}\n\nThis folder could not be created,\n\nError: {1}", _exportFolder, ex.ToString()));
                }
            }
        }
    }
}
