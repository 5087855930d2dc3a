/*
 * First import wizard page, where the user picks a lesson XML file. Next loads the file into a
 * Lesson and compares its storyboard classifications with the project's classification levels.
 * Names the project lacks are recorded in ImportSettings.MismatchedClassifications. When the
 * project does not support classification, the user either confirms that classifications will be
 * stripped or the window is closed. The file's folder is remembered in application settings. The
 * lesson, path and milestone choice are then stored in the shared settings, and the page navigates
 * to its one ImportLessonWizard2 instance after refreshing it through UpdateSettings.
 */
using System;
using System.IO;
using System.Xml;
using System.ComponentModel;
using System.Collections.Generic;
using System.Windows;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ImportLessonWizard1.xaml
    /// </summary>
    public partial class ImportLessonWizard1 : System.Windows.Controls.Page, INotifyPropertyChanged
    {
        #region Fields (3) 

        protected string _importPath;
        /// <summary>
        /// A single next page is created with this page, so each Next reuses it; UpdateSettings
        /// resets its state every time.
        /// </summary>
        protected ImportLessonWizard2 nextPage = new ImportLessonWizard2();
        protected ImportSettings _importSettings;

        #endregion Fields 

        #region Constructors (1) 

        public ImportLessonWizard1(ImportSettings importSettings)
        {
            InitializeComponent();
            DataContext = this;
            _importSettings = importSettings;
        }

        #endregion Constructors 

        #region Properties (2) 

        public string ImportPath
        {
            get
            {
                return _importPath;
            }
            set
            {
                _importPath = value;
                if(!string.IsNullOrWhiteSpace(_importPath))
                {
                    try
                    {
                        // Any exception from reading the folder out of the path, or from saving
                        // the settings, is swallowed so that setting the path never fails.
                        string folder = Path.GetDirectoryName(_importPath);
                        // For example, "C:\lessons\a.xml" stores "C:\lessons"; a bare file name
                        // yields an empty folder and nothing is stored.
                        if(!string.IsNullOrWhiteSpace(folder))
                        {
                            Properties.Settings.Default.LessonImportFolder = folder;
                            Properties.Settings.Default.Save();
                        }
                    }
                    catch(Exception)
                    {
                    }
                }
                NotifyPropertyChanged("LastImportPath");
                NotifyPropertyChanged("ImportPath");
            }
        }

        public string LastImportFolder
        {
            get
            {
                return Properties.Settings.Default.LessonImportFolder;
            }
            set
            {
                Properties.Settings.Default.LessonImportFolder = value;
                Properties.Settings.Default.Save();
                NotifyPropertyChanged("LastImportPath");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            if(PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        #endregion Properties 

        #region Methods (2) 

        // Private Methods (2) 

        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            if(NavigationService.CanGoBack)
                NavigationService.GoBack();
        }

        private void OnNextClick(object sender, RoutedEventArgs e)
        {
            // File.Exists is false for a null or empty path, so an unset path is reported here as
            // well.
            if(!File.Exists(_importPath))
            {
                MessageBox.Show(ImportPath +"\nThis file does not exist.\nPlease enter a valid filename.");
                return;
            }

            Lesson lesson = null;
            try
            {
                XmlDocument doc = new XmlDocument();
                // Any failure while loading the XML or building the Lesson is treated as a wrong
                // file type, and the user stays on this page.
                doc.Load(ImportPath);
                lesson = Lesson.FromXml(doc.InnerXml);
            }
            catch
            {
                MessageBox.Show(ImportPath + "\nThis file is not an Impression format XML file.\nPlease select a different file.");
                return;
            }

            _importSettings.MismatchedClassifications.Clear();

            bool classificationSupported = ProjectProperties.Classification.GetBoolean("SupportsClassification", false);

            // A lesson without classification records no mismatches; the warning appears only when
            // the project supports classification.
            if(lesson.Classification == string.Empty)
            {
                if(classificationSupported)
                {
                    // no classification data in file, just continue
                    MessageBox.Show("The current project supports classification, but the lesson to be imported does not contain classification data.\n\nYou can use the Storyboard Classifications dialog from the Home menu to set the classification of the imported lesson.");
                }
            }
            else
            {
                // Get the classifications for the current project
                ChildElementCollection classifications = ProjectProperties.Classification.GetCEC("Levels", new ChildElementCollection("children"));
                // The project's level names are flattened into a list for the Contains checks
                // below.
                List<string> projectClassifications = new List<string>();
                for(int i = 0; i < classifications.Count; i++)
                {
                    projectClassifications.Add(classifications[i].Name);
                }

                StoryboardCollection storyboards = lesson.Storyboards;
                string sbclasses = "";
                // For example, storyboards classed X, X and Y in a project with level [X] give
                // sbclasses "X\nX\nY\n", with duplicates kept, and a mismatch list of [Y].
                foreach(Storyboard sb in storyboards)
                {
                    string classification = sb.Classification;
                    if (!string.IsNullOrEmpty(classification))
                    {
                        sbclasses += classification + "\n";
                        // MismatchedClassifications is cleared above on each Next click, so only
                        // names from the current lesson are recorded in it.
                        if (!projectClassifications.Contains(classification) && !_importSettings.MismatchedClassifications.Contains(classification))
                        {
                            _importSettings.MismatchedClassifications.Add(classification);
                        }
                    }
                }

                // Mismatches are still recorded in this case, but ImportLessonWizard2 opens the
                // resolver only for projects that support classification.
                if(!classificationSupported)
                {
                    if(MessageBox.Show(string.Format("The lesson being imported contains the following classification designations.\n\n{0}  \n\nThis Project does not support classification.  Classifications will be removed.  Are you sure you want to import to continue?", sbclasses), "Classification Mismatch", MessageBoxButton.YesNo, MessageBoxImage.Exclamation) == MessageBoxResult.No)
                    {
                        // Answering No closes the whole wizard window, ending the import.
                        System.Windows.Window.GetWindow(this).Close();
                        return;
                    }
                    else
                    {
                        // remove classification data
                        foreach(Storyboard sb in storyboards)
                        {
                            // Every storyboard's classification is cleared, not only the
                            // mismatched ones.
                            sb.Classification = string.Empty;
                        }
                    }
                }
            }

            _importSettings.CreateMilestone = chkCreateMilestone.IsChecked.Value;
            _importSettings.ImportLesson = lesson;
            _importSettings.LessonPath = _importPath;

            // The next page is refreshed before navigation so that it shows this lesson's totals
            // and an empty map selection.
            nextPage.UpdateSettings(_importSettings);
            NavigationService.Navigate(nextPage);
        }

        #endregion Methods 
    }
}
