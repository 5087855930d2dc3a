using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Edits the layout of the lesson properties (project properties lesson > template > Layout),
    /// the layout the Lesson Properties window and the report generator read.
    /// </summary>
    public partial class LessonLayoutEditor : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// The layout LessonProperties shows when the project has none.
        /// </summary>
        private const string DEFAULT_LAYOUT = "<Layout category=\"layout\">\n</Layout>";

        /// <summary>
        /// Saves are refused once StateData.Database points elsewhere, so the layout is never
        /// written to another project.
        /// </summary>
        private readonly object _databaseAtOpen = StateData.Database;
        private bool _hasChanges;
        private string _saveStatus = "";

        public LessonLayoutEditor()
        {
            InitializeComponent();
            this.DataContext = this;
            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;

            LessonPropertiesLayoutEditor.LayoutString = ProjectProperties.GetCollection()
                .GetPPC("lesson", new PersistedPropertiesCollection("properties"))
                .GetPPC("template", new PersistedPropertiesCollection("template"))
                .GetString("Layout", DEFAULT_LAYOUT);
            LessonPropertiesLayoutEditor.EditorChanged += (s, e) => HasChanges = true;
            LessonPropertiesLayoutEditor.EditorSaveRequest += (s, e) => Save(e.Contents.ToString());
            LessonPropertiesLayoutEditor.Redraw();
        }

        public bool HasChanges { get { return _hasChanges; } set { _hasChanges = value; NotifyPropertyChanged("HasChanges"); } }

        public string SaveStatus { get { return _saveStatus; } private set { _saveStatus = value; NotifyPropertyChanged("SaveStatus"); } }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(String info) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));

        private void OnSaveSelected(object sender, ExecutedRoutedEventArgs e)
        {
            Save(LessonPropertiesLayoutEditor.LayoutString);
        }

        private void OnExitWindow(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Writes the layout into a copy of the project properties, saves that copy to the course
        /// and only then makes it the project's settings. Returns false when nothing was saved.
        /// </summary>
        private bool Save(string layout)
        {
            var database = StateData.Database;
            if (database == null || !ReferenceEquals(_databaseAtOpen, database))
            {
                SaveStatus = "The project changed since this editor opened. Nothing was saved.";
                return false;
            }

            if (!LessonPropertiesLayoutEditor.LayoutIsValid)
            {
                MessageBox.Show("Layout markup contains errors.  Markup must validate before saving.\n\nError: " + LessonPropertiesLayoutEditor.ValidationErrorMessage, "Validation Error", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            var props = (PersistedPropertiesCollection)ProjectProperties.GetCollection().Clone();
            ProjectSettings.Section(ProjectSettings.Section(props, "lesson"), "template").SetString("Layout", layout);
            try
            {
                database.Course.SaveProjectProperties(props);
            }
            catch (Exception ex)
            {
                SaveStatus = "Save could not be confirmed. Your markup is retained.";
                DatabaseFailure.Report("save the lesson layout", ex, true);
                return false;
            }

            ProjectProperties.SetCollection(props);
            HasChanges = false;
            LessonPropertiesLayoutEditor.HasChanges = false;
            // An open Lesson Properties window shows the new layout at once.
            ActiveWindows.LessonPropertiesEditor?.Refresh();
            SaveStatus = "Layout saved.";
            return true;
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            if (!HasChanges)
                return;

            var result = MessageBox.Show("You have unsaved changes.  Would you like to save now?", "Save Warning", MessageBoxButton.YesNoCancel, MessageBoxImage.Warning);
            if (result == MessageBoxResult.Cancel || (result == MessageBoxResult.Yes && !Save(LessonPropertiesLayoutEditor.LayoutString)))
                e.Cancel = true;
        }
    }
}
