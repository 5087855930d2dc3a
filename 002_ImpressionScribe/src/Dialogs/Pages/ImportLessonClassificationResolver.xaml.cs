/*
 * Lets the user resolve lesson classification names that the current project lacks. Names can be
 * resolved by adding them all to the project's classification list, or by rewriting the imported
 * lesson's storyboards to use a chosen project classification. LessonClassifications starts as a
 * copy of ImportSettings.MismatchedClassifications and shrinks as names are resolved; CanContinue
 * and Instructions follow its count. Classifications is rebuilt from project properties on every
 * read, and every write persists the whole ordered list through the course database. The up and
 * down buttons reorder that list and save it again.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs.Pages
{
    /// <summary>
    /// Interaction logic for ImportLessonClassificationResolver.xaml
    /// </summary>
    public partial class ImportLessonClassificationResolver : System.Windows.Controls.Page, System.ComponentModel.INotifyPropertyChanged
    {
        #region Fields (5) 
        /// <summary>
        /// Settings shared by the wizard pages; the replace action edits storyboards of its
        /// ImportLesson in place, and the object is handed on to ImportLessonWizard3.
        /// </summary>
        protected ImportSettings _importSettings;
        protected ObservableCollection<Classification> _classifications = new ObservableCollection<Classification>();
        protected ObservableCollection<string> _lessonClassifications = new ObservableCollection<string>();
        protected bool _canMoveUp;
        protected bool _canMoveDown;
        #endregion Fields 

        #region Constructors (1) 
        public ImportLessonClassificationResolver(ImportSettings importSettings)
        {
            InitializeComponent();
            DataContext = this;
            _importSettings = importSettings;
            // The mismatched names are copied into a new collection, so removing resolved names
            // here leaves ImportSettings.MismatchedClassifications unchanged.
            _lessonClassifications = new ObservableCollection<string>(_importSettings.MismatchedClassifications);
        }

        #endregion Constructors 

        #region Properties (6) 
        public ObservableCollection<string> LessonClassifications
        {
            get
            {
                return _lessonClassifications;
            }
            set
            {
                // The handlers mutate this collection and then assign the same instance back, just
                // to raise these three notifications; CanContinue and Instructions both depend on
                // its count.
                _lessonClassifications = value;
                NotifyPropertyChanged("LessonClassifications");
                NotifyPropertyChanged("CanContinue");
                NotifyPropertyChanged("Instructions");
            }
        }

        public ObservableCollection<Classification> Classifications
        {
            get
            {
                // Each read returns a new collection built from project properties, so edits to it
                // are not saved unless it is assigned back through the setter.
                return GetClassifications();
            }
            set
            {
                // The list is saved before the notification, so bindings that re-read the property
                // get the saved order.
                SetClassifications(value);
                NotifyPropertyChanged("Classifications");
            }
        }

        public string Instructions
        {
            get
            {
                if(LessonClassifications.Count > 0) return "  These classifications must be resolved before you can import this lesson.";
                return "  Select Next to continue.";
            }
        }

        public bool CanMoveUp
        {
            get
            {
                return _canMoveUp;
            }
            set
            {
                _canMoveUp = value;
                NotifyPropertyChanged("CanMoveUp");
            }
        }

        public bool CanMoveDown
        {
            get
            {
                return _canMoveDown;
            }
            set
            {
                _canMoveDown = value;
                NotifyPropertyChanged("CanMoveDown");
            }
        }

        public bool CanContinue
        {
            get
            {
                // is all MismatchedClassifications resolved?
                return LessonClassifications.Count == 0;
            }
        }

        #endregion Properties 

        #region Methods (11) 

        // Public Methods (3) 

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info)
        {
            if(PropertyChanged != null)
            {
                PropertyChanged(this, new System.ComponentModel.PropertyChangedEventArgs(info));
            }
        }

        // Private Methods (8) 

        private void OnMergeClassifications(object sender, RoutedEventArgs e)
        {
            // add these classifications to the project
            ObservableCollection<Classification> classifications = GetClassifications();
            // Each unresolved name becomes a new classification appended after the existing ones,
            // for example project [A, B] plus unresolved [C] gives [A, B, C].
            foreach(string s in LessonClassifications)
            {
                Classification c = new Classification();
                c.Name = s;
                classifications.Add(c);
            }
            // Assigning through the property writes the merged list to the project properties.
            Classifications = classifications;
            _lessonClassifications.Clear();
            // Clearing leaves the count at zero, so the notifications raised here turn CanContinue
            // true and switch the instructions to the continue text.
            LessonClassifications = _lessonClassifications;
        }

        private void OnReplaceClassifications(object sender, RoutedEventArgs e)
        {
            // modifies the lesson to use the classification selected
            string lessClass = (string)cbLessonClassifications.SelectedItem;
            Classification projClass = (Classification)cbProjectClassifications.SelectedItem;
            // If either combo box has no selection, nothing changes.
            if(string.IsNullOrEmpty(lessClass))
            {
                // no lesson selected
                return;
            }
            if(projClass == null)
            {
                // no project selected - this should not happen
                return;
            }
            
            // change lesson
            foreach(Storyboard sb in _importSettings.ImportLesson.Storyboards)
            {
                // Exact string comparison: every storyboard carrying the lesson name is renamed to
                // the selected project classification.
                if(sb.Classification == lessClass)
                {
                    sb.Classification = projClass.Name;
                }
            }
            
            // remove classification
            _lessonClassifications.Remove(lessClass);
            // Re-assigning raises the count-dependent notifications; after the last name is
            // removed, CanContinue becomes true.
            LessonClassifications = _lessonClassifications;
        }

        private void OnMoveItemUp(object sender, RoutedEventArgs e)
        {
            int index = lstClassifications.SelectedIndex;
            if(index < 0) return;
            // The list is copied and the item moved before saving. For example, with index 2
            // selected, Move(2, 1) swaps it with the item above, the new order is persisted, and
            // the selection is set to 1.
            ObservableCollection<Classification> classifications = new ObservableCollection<Classification>(Classifications);
            classifications.Move(index, index - 1);
            int newindex = lstClassifications.SelectedIndex; // save selected index, since setting the list will replace it
            Classifications = new ObservableCollection<Classification>(classifications);
            lstClassifications.SelectedIndex = newindex - 1; // need to set after binding has processed
            // The selection now sits one place higher, so the button states are recomputed.
            UpdateMoveButtons();
        }

        private void OnMoveItemDown(object sender, RoutedEventArgs e)
        {
            int index = lstClassifications.SelectedIndex;
            if(index < 0) return;
            ObservableCollection<Classification> classifications = new ObservableCollection<Classification>(Classifications);
            // This mirrors the move-up path: Move(index, index + 1) followed by selecting one
            // place lower.
            classifications.Move(index, index + 1);
            int newindex = lstClassifications.SelectedIndex; // save selected index, since setting the list will replace it
            Classifications = new ObservableCollection<Classification>(classifications);
            lstClassifications.SelectedIndex = newindex + 1; // need to set after binding has processed
            UpdateMoveButtons();
        }

        private void OnClassificationSelectionChange(object sender, RoutedEventArgs e)
        {
            UpdateMoveButtons();
        }

        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            if(NavigationService.CanGoBack)
                NavigationService.GoBack();
        }
        
        private void OnNextClick(object sender, RoutedEventArgs e)
        {
            // Passes the shared settings, with any storyboard renames applied, to the final wizard
            // page.
            NavigationService.Navigate(new ImportLessonWizard3(_importSettings));
        }

        public ObservableCollection<Classification> GetClassifications()
        {
            // Reads the project's "Levels" child collection, supplying an empty "children"
            // collection as the fallback, and keeps the stored order. A level is marked IsDefault
            // only when its name equals the DefaultClassification string.
            ChildElementCollection classifications = ProjectProperties.Classification.GetCEC("Levels", new ChildElementCollection("children"));
            ObservableCollection<Classification> coll = new ObservableCollection<Classification>();
            string defaultclass = ProjectProperties.Classification.GetString("DefaultClassification", "");
            for(int i = 0; i < classifications.Count; i++)
            {
                bool isDefault = classifications[i].Name == defaultclass;
                coll.Add(new Classification { Name = classifications[i].Name, IsDefault = isDefault });
            }
            return coll;
        }

        public void SetClassifications(ObservableCollection<Classification> classifications)
        {
            // The Levels collection is rebuilt from scratch, with one ClassificationLevel element
            // per entry in list order. Only Name is written, and IsDefault is not stored here.
            ChildElementCollection classificationCollection = new ChildElementCollection("children");

            foreach(Classification classification in classifications)
            {
                ChildElement ce = new ChildElement(classification.Name, "ClassificationLevel");
                classificationCollection.Add(ce);
            }

            PersistedPropertiesCollection projProps = ProjectProperties.GetCollection();

            // The new Levels replace those in the project's "classification" properties
            // collection, and the whole project property set is then saved.
            projProps.GetPPC("classification", new PersistedPropertiesCollection("properties")).SetCEC("Levels", classificationCollection);

            try
            {
                _importSettings.Database.Course.SaveProjectProperties(projProps);
            }
            catch(Exception ex)
            {
                // A save failure is only shown to the user. Callers carry on, and the
                // property-change notification is still raised.
                MessageBox.Show(ex.Message);
            }
        }

        private void UpdateMoveButtons()
        {
            // Up needs a selection below the first item.
            CanMoveUp = lstClassifications.SelectedIndex > 0;
            // Down needs a selection that is not the last item. For example, with 3 items and
            // index 2 selected, 2 + 1 < 3 is false, so CanMoveDown is false.
            CanMoveDown = lstClassifications.SelectedIndex > -1 && (lstClassifications.SelectedIndex + 1 < lstClassifications.Items.Count);
        }
        #endregion Methods 
    }
}
