/*
 * Lets the user replace one classification used by the current lesson's storyboards with a level
 * defined in the project properties. Both lists bind to this window through its DataContext:
 * LessonClassifications is built from the storyboards in StateData.Lesson, and
 * ProjectClassifications is read again from project properties on every access. The replace action
 * is enabled only while the lesson and project selections differ. Replacing rewrites the matching
 * storyboards in memory, raises LessonChanged, saves the lesson to the database and then rebuilds
 * the lesson list. In both lists the entry "(none)" stands for a null or empty storyboard
 * classification.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs {
    /// <summary>
    /// Interaction logic for ClassificationAssignerDialog.xaml
    /// </summary>
    public partial class ClassificationAssignerDialog : Window, INotifyPropertyChanged {
        /// <summary>
        /// Replaced as a whole by UpdateLessonClassifications rather than edited item by item, so
        /// the property setter's change notification is what refreshes the bound list.
        /// </summary>
        private ObservableCollection<string> _lessonClassifications = new ObservableCollection<string>();
        private bool _canReclassify;

        /// <summary>
        /// Raised only when a replacement changed at least one storyboard, and before the lesson is
        /// saved.
        /// </summary>
        public event LessonChangedEventHandler LessonChanged;

        /// <summary>
        /// DataContext is set to this window so the XAML bindings resolve against its properties,
        /// and the lesson list is filled at once from StateData.Lesson as it stands when the dialog
        /// opens.
        /// </summary>
        public ClassificationAssignerDialog() {
            this.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner;
            this.Owner = Application.Current.MainWindow;

            InitializeComponent();

            // Set up data context
            this.DataContext = this;

            // Add classifications from current lesson
            UpdateLessonClassifications();
        }

        public ObservableCollection<string> LessonClassifications {
            get {
                return _lessonClassifications;
            }
            set {
                _lessonClassifications = value;
                this.NotifyPropertyChanged("LessonClassifications");
            }
        }

        /// <summary>
        /// Builds a new collection from project properties on each read and never raises a change
        /// notification, so the bound list reflects the settings as they were when the binding last
        /// read it.
        /// </summary>
        public ObservableCollection<Classification> ProjectClassifications {
            get {
                return GetClassifications();
            }
        }

        public bool CanReclassify {
            get {
                return _canReclassify;
            }
            set {
                _canReclassify = value;
                this.NotifyPropertyChanged("CanReclassify");
            }
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(String info) {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(info));
        }
        #endregion


        /// <summary>
        /// When no project level is selected, CanReclassify keeps its previous value. Otherwise it
        /// is true only for differing names: lesson "Basic" with project "Basic" gives false, with
        /// project "Advanced" gives true, and "(none)" against "(none)" gives false.
        /// </summary>
        public void OnClassificationSelectionChanged(object sender, RoutedEventArgs e) {
            Classification selectedClass = cbProjectClassifications.SelectedItem as Classification;
            if (selectedClass == null)
                return;

            if (cbLessonClassifications.SelectedItem == null) {
                this.CanReclassify = false;
                return;
            }

            this.CanReclassify = ((string)cbLessonClassifications.SelectedItem != selectedClass.Name);
        }

        // Get available Classifications from Project properties
        public ObservableCollection<Classification> GetClassifications() {
            // A missing "Levels" entry falls back to an empty collection, so the result then holds
            // only the "(none)" entry.
            ChildElementCollection nodes = ProjectProperties.Classification.GetCEC("Levels", new ChildElementCollection("children"));
            ObservableCollection<Classification> classifications = new ObservableCollection<Classification>();
            string defaultLevel = ProjectProperties.Classification.GetString("DefaultClassification", "");

            // "(none)" is always the first entry and is never marked as default; choosing it as
            // the target clears classifications.
            classifications.Add(new Classification { Name = "(none)" });

            for (int i = 0; i < nodes.Count; i++) {
                // A level is flagged as default when its name equals the stored
                // DefaultClassification setting; several levels with that same name would each be
                // flagged.
                bool isDefault = nodes[i].Name == defaultLevel;
                classifications.Add(new Classification { Name = nodes[i].Name, IsDefault = isDefault });
            }

            return classifications;
        }

        // Populate the Lesson classifications based on the StateData.Lesson data
        private void UpdateLessonClassifications() {
            List<string> classifications = new List<string>();

            // With no current lesson the list stays empty.
            if (StateData.Lesson != null) {
                foreach (var sb in StateData.Lesson.Storyboards) {
                    // Null and empty classifications share one "(none)" entry, inserted at index 0
                    // so it stays first whatever the storyboard order; other names keep first-seen
                    // order without duplicates. Storyboards "B", "", "A", "B" give ["(none)", "B",
                    // "A"].
                    if (sb.Classification == null || sb.Classification == string.Empty) {
                        if (!classifications.Contains("(none)"))
                            classifications.Insert(0, ("(none)"));
                    }
                    else {
                        if (!classifications.Contains(sb.Classification))
                            classifications.Add(sb.Classification);
                    }
                }
            }

            this.LessonClassifications = new ObservableCollection<string>(classifications);
        }

        private void OnReplaceClassifications(object sender, RoutedEventArgs e) {
            var oldClassification = (string)cbLessonClassifications.SelectedItem;
            var newClassification = ((Classification)cbProjectClassifications.SelectedItem);

            // The confirmation comes first; choosing Cancel leaves every storyboard untouched.
            if (MessageBox.Show($"Are you sure you want to replace all storyboards with classification \"{oldClassification}\" with \"{newClassification?.Name}\"", "Replace Classification", MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.Cancel)
                return;

            // Without a lesson selection or a project selection the handler ends here without
            // changing anything or showing a message.
            if (string.IsNullOrEmpty(oldClassification))
                return;

            if (newClassification == null)
                return;

            var sbs = StateData.Lesson.Storyboards;

            int count = 0;
            //loop through sb's and change any with classification of old one to new one.
            foreach (var sb in sbs) {
                // Choosing "(none)" as the source matches storyboards whose classification is null
                // or empty, not the literal text.
                if (oldClassification == "(none)") {
                    if (sb.Classification == null || sb.Classification == string.Empty) {
                        count++;
                        // Choosing "(none)" as the target stores null, so the literal "(none)" is
                        // never written to a storyboard.
                        sb.Classification = (newClassification.Name != "(none)") ? newClassification.Name : null;
                    }
                }
                else {
                    if (sb.Classification == oldClassification) {
                        count++;
                        sb.Classification = (newClassification.Name != "(none)") ? newClassification.Name : null;
                    }
                }
            }

            // LessonChanged is raised only when something changed; the message wording depends on
            // whether classifications were set or cleared.
            if (count > 0) {
                LessonChanged?.Invoke(this, new LessonChangedEventArgs(false, true, "classification change"));

                if (newClassification.Name != "(none)") {
                    MessageBox.Show($"{count} storyboard classifications set to \"{newClassification.Name}\".");
                }
                else {
                    MessageBox.Show($"Classification data remove from {count} storyboard(s)");
                }
            }
            else {
                MessageBox.Show("No storyboards were modified.");
            }

            // The save runs even when no storyboard was modified. The lesson list is rebuilt only
            // after a successful save; on failure the in-memory changes remain and only an error
            // box is shown.
            try {
                StateData.Database.Lessons.SaveData(StateData.Lesson, true);
                UpdateLessonClassifications();
            }
            catch (Exception ex) {
                Xceed.Wpf.Toolkit.MessageBox.Show($"Could not save lesson to database.\n\nError: {ex.Message}", "Lesson Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void OnCloseClick(object sender, RoutedEventArgs e) {
            this.Close();
        }
    }
}
