/*
 * Loads a clone of the live project properties into the tagged text boxes and check boxes, two
 * flag panels built from enums, a storyboard type list and an editable list of classification
 * levels, and records what each one showed. On OK the dialog checks that the same database is
 * still open and writes back only the values that differ from what was shown. It then saves the
 * working copy to the course, makes it the live collection and tries to export the configuration
 * file. Importing settings replaces the working copy and shows everything again. LessonChanged is
 * raised when storyboard types, imported settings or classification change.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Impression.Components;
using Impression.Persistence;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// The project's settings by section (general, viewer, storyboard types, media, package,
    /// classification). Edits go into a copy of the project properties, which OK saves to the
    /// course before it becomes the project's settings. Storyboard types are imported and removed
    /// at once, as the template import does.
    /// </summary>
    public partial class ProjectSettings : Window
    {
        public event LessonChangedEventHandler LessonChanged;

        /// <summary>
        /// The working copy; it is saved whole, so an imported settings file is saved as it is.
        /// </summary>
        private PersistedPropertiesCollection _props;
        /// <summary>
        /// The XAML value of each field (the default when the project has none) and the value
        /// shown; only fields whose value differs from the one shown are written back.
        /// </summary>
        private readonly Dictionary<Control, object> _defaults = new Dictionary<Control, object>();
        private readonly Dictionary<Control, object> _shown = new Dictionary<Control, object>();
        /// <summary>
        /// Captured when the window is created, before the constructor body runs. OK compares this
        /// reference with the database open at that moment, so switching projects in between blocks
        /// the save.
        /// </summary>
        private readonly object _databaseAtOpen = StateData.Database;
        /// <summary>
        /// What the flag panels and classification controls showed after the last ShowProperties
        /// call. OK writes each of these only when the current value differs.
        /// </summary>
        private int _optimizeFlagsShown, _xmlOutputFlagsShown;
        private List<string> _levelsShown = new List<string>();
        private string _defaultLevelShown = "";
        /// <summary>
        /// Set by a successful import and never cleared, so OK then also asks for a lesson map
        /// editor refresh.
        /// </summary>
        private bool _imported;

        public ObservableCollection<string> StoryboardTypes { get; } = new ObservableCollection<string>();
        public ObservableCollection<string> ClassificationLevels { get; } = new ObservableCollection<string>();

        public ProjectSettings()
        {
            InitializeComponent();
            DataContext = this;
            // Set here rather than bound, so the default level can be selected at once.
            cbDefaultClassification.ItemsSource = ClassificationLevels;

            // With no project open the whole window is disabled and _props stays null. OK then
            // stops at its database check before _props is used.
            if (StateData.Database == null)
            {
                IsEnabled = false;
                return;
            }
            // The dialog edits the object returned by Clone rather than the live collection. Only
            // OK hands it to SetCollection.
            ShowProperties((PersistedPropertiesCollection)ProjectProperties.GetCollection().Clone());
        }

        /// <summary>
        /// Shows the section of that key (general, viewer, storyboard_types, media_text, package,
        /// classification); an unknown key leaves the first one shown.
        /// </summary>
        public void SelectSection(string section)
        {
            // Matching ignores case. Each matching tab is selected in turn, so when tags are
            // duplicated the last one wins.
            foreach (TabItem tab in Sections.Items)
                if (string.Equals(tab.Tag as string, section, StringComparison.OrdinalIgnoreCase))
                    tab.IsSelected = true;
        }

        /// <summary>
        /// The named section of the project properties, added when it is missing.
        /// </summary>
        internal static PersistedPropertiesCollection Section(PersistedPropertiesCollection parent, string name)
        {
            var section = parent.GetPPC(name, null);
            if (section == null)
            {
                section = new PersistedPropertiesCollection(name);
                // Attaching the new section means the Set calls that follow are stored in the
                // parent, unlike the unattached defaults used when only reading.
                parent.SetPPC(name, section);
            }
            return section;
        }

        private void ShowProperties(PersistedPropertiesCollection props)
        {
            _props = props;
            foreach (Control field in Fields(this))
            {
                // Defaults are captured on the first call only. After an import, the fallback for
                // a missing key is therefore still the XAML value, not the value shown before the
                // import.
                if (!_defaults.ContainsKey(field))
                    _defaults[field] = Value(field);
                // key[0] names the section and key[1] the property, and any further '/' parts are
                // ignored. For example, "general/ConfigPath" reads ConfigPath from general.
                string[] key = ((string)field.Tag).Split('/');
                // A missing section yields an empty collection that is not added to props, so
                // reading never adds sections and the defaults fill every field.
                var section = props.GetPPC(key[0], new PersistedPropertiesCollection(key[0]));
                if (field is TextBox text)
                    text.Text = section.GetString(key[1], (string)_defaults[field]);
                else
                    ((CheckBox)field).IsChecked = section.GetBoolean(key[1], (bool)_defaults[field]);
                // Recorded after the value is set, so it reflects what the control actually shows.
                _shown[field] = Value(field);
            }

            // OK writes these values under export/LessonOptimizeFlags and
            // export/LessonXMLOutputFlags, the same keys the lesson export reads.
            _optimizeFlagsShown = ShowFlags(pnlOptimizeFlags, typeof(LessonOptimizeFlags), (int)Optimizer.GetLessonOptimizeFlags(props));
            _xmlOutputFlagsShown = ShowFlags(pnlXmlOutputFlags, typeof(XmlOutputFlags), (int)XmlFormatter.GetXmlOutputFlags(props));
            ShowStoryboardTypes();

            var classification = props.GetPPC("classification", new PersistedPropertiesCollection("classification"));
            var levels = classification.GetCEC("Levels", new ChildElementCollection("children"));
            ClassificationLevels.Clear();
            for (int i = 0; i < levels.Count; i++)
                ClassificationLevels.Add(levels[i].Name);
            // A copy of the level names in their order. OK compares with SequenceEqual, so
            // reordering alone counts as a change.
            _levelsShown = ClassificationLevels.ToList();
            cbDefaultClassification.SelectedItem = classification.GetString("DefaultClassification", "");
            // Read back from the combo box rather than from the stored string, so OK compares
            // against the selection actually shown.
            _defaultLevelShown = cbDefaultClassification.SelectedItem as string ?? "";
        }

        private void ShowStoryboardTypes()
        {
            StoryboardTypes.Clear();
            // The types are stored as one ';'-separated string with empty parts dropped. For
            // example, "A;;B;" lists A and B.
            foreach (string type in _props.GetPPC("general", new PersistedPropertiesCollection("general")).GetString("StoryboardTypes", "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                StoryboardTypes.Add(type);
        }

        /// <summary>
        /// The text boxes and check boxes whose Tag names a project property ("section/key").
        /// </summary>
        private static IEnumerable<Control> Fields(DependencyObject parent)
        {
            foreach (object child in LogicalTreeHelper.GetChildren(parent))
            {
                // Only a Tag string that holds '/' marks a field, so untagged controls and
                // controls with other tags are skipped.
                if ((child is TextBox || child is CheckBox) && ((Control)child).Tag is string tag && tag.Contains('/'))
                    yield return (Control)child;
                // Every dependency object is searched in turn, including a field itself, so fields
                // nested anywhere in the logical tree are found.
                if (child is DependencyObject element)
                    foreach (Control field in Fields(element))
                        yield return field;
            }
        }

        private static object Value(Control field)
        {
            // An indeterminate check box (IsChecked null) counts as false.
            return field is TextBox text ? (object)text.Text : ((CheckBox)field).IsChecked == true;
        }

        private string FieldText(string tag)
        {
            // First throws when no tagged text box has this tag. The caller's catch shows that as
            // an error message.
            return Fields(this).OfType<TextBox>().First(t => (string)t.Tag == tag).Text;
        }

        /// <summary>
        /// One check box for each flag of the enum; returns the value as shown.
        /// </summary>
        private static int ShowFlags(Panel panel, Type flags, int value)
        {
            panel.Children.Clear();
            foreach (object flag in Enum.GetValues(flags))
            {
                // Enum members with the value zero get no check box, since they carry no bit.
                int bit = Convert.ToInt32(flag);
                if (bit != 0)
                    panel.Children.Add(new CheckBox { Content = flag.ToString(), Tag = bit, IsChecked = (value & bit) == bit, Margin = new Thickness(0, 2, 12, 2) });
            }
            // Returning the value read back drops any bit that has no check box. For example, with
            // flags 1, 2 and 4 and a stored -1, all three are ticked and 7 is returned, so OK with
            // no edits writes nothing.
            return ReadFlags(panel);
        }

        private static int ReadFlags(Panel panel)
        {
            // Sums the ticked bits. For distinct single-bit flags the sum equals combining them
            // with OR.
            return panel.Children.OfType<CheckBox>().Where(c => c.IsChecked == true).Sum(c => (int)c.Tag);
        }

        #region Event Handlers

        private void OnOkClick(object sender, RoutedEventArgs e)
        {
            var database = StateData.Database;
            // Also stops when the project was closed, or another one opened, after the dialog was
            // created.
            if (database == null || !ReferenceEquals(database, _databaseAtOpen))
            {
                MessageBox.Show(this, "The project changed since Project Settings opened. Nothing was saved.", "Project Settings", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            bool classificationChanged = false;
            foreach (Control field in Fields(this))
            {
                object value = Value(field);
                // Unchanged fields are skipped, leaving whatever the working copy already holds,
                // including imported values.
                if (Equals(value, _shown[field]))
                    continue;
                string[] key = ((string)field.Tag).Split('/');
                if (value is string text)
                    Section(_props, key[0]).SetString(key[1], text);
                else
                    Section(_props, key[0]).SetBoolean(key[1], (bool)value);
                // Any edit in the classification section marks a classification change for the
                // LessonChanged event.
                classificationChanged |= key[0] == "classification";
            }

            int optimizeFlags = ReadFlags(pnlOptimizeFlags), xmlOutputFlags = ReadFlags(pnlXmlOutputFlags);
            if (optimizeFlags != _optimizeFlagsShown)
                Section(_props, "export").SetInt("LessonOptimizeFlags", optimizeFlags);
            if (xmlOutputFlags != _xmlOutputFlagsShown)
                Section(_props, "export").SetInt("LessonXMLOutputFlags", xmlOutputFlags);

            string defaultLevel = cbDefaultClassification.SelectedItem as string ?? "";
            // A change to the list, to its order or to the default rewrites both the whole level
            // collection and the default together.
            if (!ClassificationLevels.SequenceEqual(_levelsShown) || defaultLevel != _defaultLevelShown)
            {
                var levels = new ChildElementCollection("children");
                foreach (string level in ClassificationLevels)
                    levels.Add(new ChildElement(level, "ClassificationLevel"));
                Section(_props, "classification").SetCEC("Levels", levels);
                Section(_props, "classification").SetString("DefaultClassification", defaultLevel);
                classificationChanged = true;
            }

            try
            {
                // Saved to the course first. On failure the report is shown, the dialog stays open
                // and the live properties are not replaced.
                database.Course.SaveProjectProperties(_props);
            }
            catch (Exception ex)
            {
                DatabaseFailure.Report("save the project settings", ex, true);
                return;
            }
            // Only after a successful save does the working copy become the project's properties.
            ProjectProperties.SetCollection(_props);

            try
            {
                // A failure here only produces a warning, because the settings are already saved,
                // and the dialog still closes.
                HelperFunctions.ExportConfigurationFileIfPossible();
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, "Project settings were saved, but config.json could not be exported.\n\nError: " + ex.Message, "Export Failed", MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            if (_imported || classificationChanged)
                LessonChanged?.Invoke(this, new LessonChangedEventArgs(_imported, true, _imported ? "project settings import" : "classification change"));

            DialogResult = true;
        }

        private void OnImportSettingsClick(object sender, RoutedEventArgs e)
        {
            // The project root from the working copy is passed to the reader. A null result leaves
            // the dialog as it was.
            var imported = ProjectProperties.ReadFromFile(_props.GetPPC("general", new PersistedPropertiesCollection("general")).GetString("ProjectRoot", ""));
            if (imported == null)
                return;

            // Shown for review; OK saves it as the project's settings.
            ShowProperties(imported);
            _imported = true;
        }

        private void OnExportSettingsClick(object sender, RoutedEventArgs e)
        {
            ProjectProperties.ExportToFile();
        }

        private void OnExportConfigurationClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Uses the path currently typed in the dialog, even when OK has not saved it yet.
                HelperFunctions.ExportConfigurationFile(FieldText("general/ConfigPath"));
                MessageBox.Show(this, "Configuration Export successful.", "", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Export Failed", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void OnImportTemplateClick(object sender, RoutedEventArgs e)
        {
            // Only a completed import updates the working copy and the list.
            if (AssetImporter.ImportStoryboardTemplate())
                StoryboardTypesSaved();
        }

        private void OnRemoveStoryboardTypeClick(object sender, RoutedEventArgs e)
        {
            string type = lstStoryboardTypes.SelectedItem as string;
            if (type == null)
                return;

            if (MessageBox.Show(this, "Remove the storyboard type '" + type + "' and its template from the project?", "Storyboard Types", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            // The same two steps the template import takes to replace a type.
            if (AssetImporter.RequireTemplateAdministrator() && ProjectProperties.RemoveStoryboardType(type) && ProjectProperties.RemoveTemplate(type))
                StoryboardTypesSaved();
        }

        /// <summary>
        /// The types and templates are already saved; the working copy takes them over so OK does
        /// not write the old ones back, and the open lesson's storyboards are refreshed.
        /// </summary>
        private void StoryboardTypesSaved()
        {
            var live = ProjectProperties.GetCollection();
            // Copies the live types string into the working copy, so OK keeps the new list instead
            // of the old one.
            Section(_props, "general").SetString("StoryboardTypes", live.GetPPC("general", new PersistedPropertiesCollection("general")).GetString("StoryboardTypes", ""));
            _props.SetPPC("Templates", (PersistedPropertiesCollection)live.GetPPC("Templates", new PersistedPropertiesCollection("Templates")).Clone());
            ShowStoryboardTypes();
            LessonChanged?.Invoke(this, new LessonChangedEventArgs(false, true, "storyboard types change"));
        }

        private void OnAddLevelClick(object sender, RoutedEventArgs e)
        {
            string level = txtNewLevel.Text.Trim();
            // Blank text and exact, case-sensitive duplicates are ignored, and in those cases the
            // text box keeps its text.
            if (level.Length == 0 || ClassificationLevels.Contains(level))
                return;
            ClassificationLevels.Add(level);
            txtNewLevel.Clear();
        }

        private void OnRemoveLevelClick(object sender, RoutedEventArgs e)
        {
            if (lstClassificationLevels.SelectedItem is string level)
                ClassificationLevels.Remove(level);
        }

        private void OnMoveLevelClick(object sender, RoutedEventArgs e)
        {
            int from = lstClassificationLevels.SelectedIndex;
            // The button's Tag holds the step as text, for example "-1". From index 0 that gives
            // -1, and nothing moves.
            int to = from + int.Parse((string)((Button)sender).Tag);
            // from is -1 when no level is selected.
            if (from < 0 || to < 0 || to >= ClassificationLevels.Count)
                return;
            ClassificationLevels.Move(from, to);
            // Selecting the new index keeps the moved level selected, so repeated clicks keep
            // moving it.
            lstClassificationLevels.SelectedIndex = to;
        }

        #endregion
    }
}
