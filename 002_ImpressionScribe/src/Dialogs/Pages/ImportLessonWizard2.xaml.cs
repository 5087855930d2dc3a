/*
 * Second import wizard page. It shows the lesson's storyboard count, lets the user pick a subset
 * of lesson maps through LessonMapSelector, and takes an import method and a location from radio
 * buttons. On Next it writes these choices into the shared ImportSettings. UpdateSettings supplies
 * the settings and lesson and resets the selection, so it must run before the page is shown. Next
 * opens the classification resolver only when the project supports classification and mismatched
 * names exist; otherwise it goes straight to ImportLessonWizard3.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ImportLessonWizard2.xaml
    /// </summary>
    public partial class ImportLessonWizard2 : System.Windows.Controls.Page, INotifyPropertyChanged
    {
        #region Fields (6) 
        protected Lesson _lesson;
        /// <summary>
        /// -1 means no subset has been chosen, and it is displayed as "All selected".
        /// </summary>
        protected int _numberOfSelectedStoryboards = -1;
        protected LessonMapCollection _selectedMaps;
        protected ImportSettings _importSettings;
        /// <summary>
        /// Stays Unknown until an import-method radio button is checked, which keeps CanContinue
        /// false.
        /// </summary>
        protected ImportMethods _importMethod = ImportMethods.Unknown;
        protected ImportLocations _importLocation = ImportLocations.NA;
        #endregion Fields 

        #region Constructors (1) 
        public ImportLessonWizard2()
        {
            InitializeComponent();
            DataContext = this;
        }
        #endregion Constructors 

        #region Properties (3) 

        public string LessonTotals
        {
            get
            {
                if(_lesson == null)
                {
                    return "";
                }
                string lessonTotals = "";
                int storyboardCount = 0;
                foreach(LessonMap lm in _lesson.Maps)
                {
                    // The total is the sum of the map lengths. For example, maps of 3 and 5 give
                    // "8 storyboards ( All selected )", or "8 storyboards ( 4 selected )" after 4
                    // are chosen.
                    storyboardCount += lm.Length;
                }
                lessonTotals = string.Format("{0} storyboards", storyboardCount);
                if(_numberOfSelectedStoryboards >= 0)
                {
                    lessonTotals += string.Format(" ( {0} selected )", _numberOfSelectedStoryboards);
                }
                else
                {
                    lessonTotals += " ( All selected )";
                }
                return lessonTotals;
            }
        }

        public Lesson ImportLesson
        {
            get
            {
                return _lesson;
            }
        }

        public bool CanContinue
        {
            get
            {
                return _importMethod != ImportMethods.Unknown;
            }
        }

        #endregion Properties 

        #region Methods (6) 

        // Public Methods (1) 

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            if(PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        public void UpdateSettings(ImportSettings importSettings)
        {
            _importSettings = importSettings;
            _lesson = _importSettings.ImportLesson;
            // The earlier map choice is discarded, because the same page instance may receive a
            // different lesson.
            _selectedMaps = null;
            _numberOfSelectedStoryboards = -1;
            NotifyPropertyChanged("LessonTotals");
        }

        // Private Methods (5) 

        private void OnSelectLessonMapClick(object sender, RoutedEventArgs e)
        {
            // The current selection is passed in so the dialog can start from it, and whatever the
            // dialog holds after it closes is taken as the new selection.
            LessonMapSelector dialog = new LessonMapSelector(Window.GetWindow(this), _lesson, _selectedMaps);
            dialog.ShowDialog();
            _selectedMaps = dialog.SelectedMaps;
            _numberOfSelectedStoryboards = dialog.SelectedStoryboardCount;
            NotifyPropertyChanged("LessonTotals");
        }

        private void OnImportMethodChecked(object sender, RoutedEventArgs e)
        {
            // Dispatch is on the radio button's Name, which must match the XAML. Any other name
            // leaves the previous method unchanged.
            string rd = (sender as RadioButton).Name;
            switch(rd)
            {
                case "rbinsert":
                    _importMethod = ImportMethods.Insert;
                    break;
                case "rbOverwrite":
                    _importMethod = ImportMethods.Overwrite;
                    break;
                case "rbAsTemplate":
                    _importMethod = ImportMethods.Template;
                    break;
            }
            NotifyPropertyChanged("CanContinue");
        }

        private void OnImportLocationChecked(object sender, RoutedEventArgs e)
        {
            string rd = (sender as RadioButton).Name;
            switch(rd)
            {
                case "rbAppend":
                    _importLocation = ImportLocations.End;
                    break;
                case "rbPrepend":
                    _importLocation = ImportLocations.Beginning;
                    break;
                case "rbContainer":
                    _importLocation = ImportLocations.Container;
                    break;
            }
            NotifyPropertyChanged("CanContinue");
        }

        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            if(NavigationService.CanGoBack)
                NavigationService.GoBack();
        }

        private void OnNextClick(object sender, RoutedEventArgs e)
        {
            _importSettings.ImportMethod = _importMethod;
            _importSettings.ImportLocation = _importLocation;
            // This is null when no subset was chosen through the map selector.
            _importSettings.SelectedMaps = _selectedMaps;
            _importSettings.GenerateSBIDs = chkGenerateIDs.IsChecked.Value;
            // Both ID flags come from the single chkGenerateIDs checkbox.
            _importSettings.GenerateIdentifiers = chkGenerateIDs.IsChecked.Value;

            // The resolver is shown only when the project supports classification and
            // ImportLessonWizard1 recorded at least one name the project lacks.
            if (ProjectProperties.Classification.GetBoolean("SupportsClassification", false) && _importSettings.MismatchedClassifications.Count > 0)
            {
                NavigationService.Navigate(new ImportLessonClassificationResolver(_importSettings));
            }
            else
            {
                NavigationService.Navigate(new ImportLessonWizard3(_importSettings));
            }
        }
        #endregion Methods 
    }
}
