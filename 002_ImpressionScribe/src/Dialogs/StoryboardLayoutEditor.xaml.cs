/*
 * A dialog for editing storyboard layout templates, each an XML string stored under the
 * "Templates" group of a cloned copy of the project properties. Picking an item in the list loads
 * its layout into the editor and records its category as a baseline; editor edits raise
 * HasChanges, and switching items, creating an item or closing the window asks to save first.
 * Saving checks the markup, then a background worker writes the compacted layout into the cloned
 * properties, pushes the clone back and stores it in the database. The completion handler compares
 * the saved category with the baseline, raises LessonChanged and exports the configuration.
 * Deleting writes the clone back directly, without the worker.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Xml.Linq;
using Impression.Persistence;
using ImpressionScribe.UserControls;
using EncodingTypes = Impression.Persistence.EncodingTypes;


namespace ImpressionScribe.Dialogs
{
    public partial class StoryboardLayoutEditor : INotifyPropertyChanged
    {
        public event LessonChangedEventHandler LessonChanged;

        /// <summary>
        /// Set after each successful save to whether that save moved its layout to a different
        /// category than the one recorded when its item was loaded.
        /// </summary>
        public bool CategoryChanged = false;
        private bool _hasChanges = false;
        private bool _isClosing = false;
        private ObservableCollection<StoryboardLayoutItem> _storyboardTypes = new ObservableCollection<StoryboardLayoutItem>();
        /// <summary>
        /// Both initial collections are replaced in the constructor by the cloned project
        /// properties and their "Templates" group.
        /// </summary>
        private PersistedPropertiesCollection _projectProps = new PersistedPropertiesCollection("properties");
        private PersistedPropertiesCollection _templateProps = new PersistedPropertiesCollection("properties");
        /// <summary>
        /// Category of the layout as it was when loaded into the editor; passed to each save and
        /// compared against the saved text afterwards.
        /// </summary>
        private string _initialCategory = string.Empty;

        public StoryboardLayoutEditor()
        {
            InitializeComponent();
            DataContext = this;

            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;

            // Edits go into a clone, which ProjectProperties.SetCollection only receives after a
            // save or delete.
            _projectProps = ProjectProperties.GetCollection().Clone() as PersistedPropertiesCollection;
            _templateProps = _projectProps.GetPPC("Templates", new PersistedPropertiesCollection("properties"));

            // With no database the list stays empty, so nothing can be selected or saved.
            if (StateData.Database == null)
            {
                return;
            }

            CreateStoryboardLayoutList();
        }

        public ObservableCollection<StoryboardLayoutItem> StoryboardTypes
        {
            get { return _storyboardTypes; }
            private set
            {
                _storyboardTypes = value;
                NotifyPropertyChanged("StoryboardTypes");
            }
        }

        public bool HasChanges
        {
            get { return _hasChanges; }
            set
            {
                _hasChanges = value;
                NotifyPropertyChanged("HasChanges");
            }
        }

        private void OnLayoutEditorChanged(object sender, EventArgs e)
        {
            HasChanges = true;
        }

        private void OnStoryboardTypeSelected(object sender, SelectionChangedEventArgs e)
        {
            // A selection that only removes an item, such as the list being cleared, loads
            // nothing.
            if (e.AddedItems.Count == 0)
            {
                return;
            }

            var listBox = sender as ListBox;
            var newItem = (StoryboardLayoutItem)e.AddedItems[0];

            if (newItem == null)
            {
                return;
            }

            // The prompt appears only when moving away from an item; a first selection, with
            // nothing removed, loads straight away.
            if (HasChanges && e.RemovedItems.Count > 0)
            {
                var result = MessageBox.Show("The layout in the editor has unsaved changes.  Would you like to save before continuing?", "Changes Pending", MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);
                var saveNotStarted = false;

                if (result == MessageBoxResult.Yes)
                {
                    var previousItem = (StoryboardLayoutItem)e.RemovedItems[0];

                    if (previousItem != null)
                    {
                        Save(previousItem.Name, LayoutEditor.LayoutString);
                        // A save that did not start (invalid markup, or the duplicate warning
                        // cancelled) keeps the previous item, as Cancel does.
                        saveNotStarted = !_busyIndicator.IsBusy;
                    }
                }

                if (result == MessageBoxResult.Cancel || saveNotStarted)
                {
                    // The handler is detached so putting the previous item back does not re-enter
                    // this method and prompt again.
                    listBox.SelectionChanged -= OnStoryboardTypeSelected;
                    listBox.SelectedItem = e.RemovedItems[0];
                    listBox.Items.Refresh();
                    listBox.SelectionChanged += OnStoryboardTypeSelected;

                    return;
                }
            }

            // The flag is cleared and the baseline category taken before the new layout is loaded,
            // so the next save compares against this item.
            HasChanges = false;
            _initialCategory = GetLayoutCategory(newItem.Layout);

            // With the handler detached, any EditorChanged raised while the text is replaced
            // cannot mark the freshly loaded layout as changed.
            LayoutEditor.EditorChanged -= OnLayoutEditorChanged;
            LayoutEditor.LayoutString = newItem.Layout;
            LayoutEditor.HasChanges = false;
            LayoutEditor.EditorChanged += OnLayoutEditorChanged;
        }

        private void OnWindowClosing(object sender, CancelEventArgs e)
        {
            // With no selected item, answering Yes falls through and the window closes unsaved; No
            // also lets it close.
            if (HasChanges)
            {
                var result = MessageBox.Show("You may have unsaved changes.  Would you like to save now?", "Save Warning", MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);

                if (result == MessageBoxResult.Yes)
                {
                    if (StoryboardTypesListBox.SelectedItem != null)
                    {
                        var selectedItem = (StoryboardLayoutItem)StoryboardTypesListBox.SelectedItem;
                        Save(selectedItem.Name, LayoutEditor.LayoutString);

                        // Closing is cancelled because the save runs on a worker; the completion
                        // handler closes the window once _isClosing is set.
                        _isClosing = true;
                        e.Cancel = true;

                        return;
                    }
                }
                else if (result == MessageBoxResult.Cancel)
                {
                    e.Cancel = true;
                }
            }
        }

        private void OnCreateNewStoryboard(object sender, ExecutedRoutedEventArgs e)
        {
            if (HasChanges && StoryboardTypesListBox.SelectedItem != null)
            {
                var result = MessageBox.Show("The layout in the editor has unsaved changes.  Would you like to save before continuing?", "Changes Pending", MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation);

                if (result == MessageBoxResult.Yes)
                {
                    var selectedItem = (StoryboardLayoutItem)StoryboardTypesListBox.SelectedItem;

                    if (selectedItem != null)
                    {
                        // The save is started but not waited for; creation goes on while the
                        // worker runs.
                        Save(selectedItem.Name, LayoutEditor.LayoutString);
                    }
                }
                else if (result == MessageBoxResult.Cancel)
                {
                    return;
                }
            }

            var prompt = new NewStoryboardLayoutPrompt(this);
            prompt.ShowDialog();

            if (prompt.DialogResult == true && !string.IsNullOrWhiteSpace(prompt.NewStoryboardTitle))
            {
                var title = prompt.NewStoryboardTitle;
                // A new layout is an empty root element carrying only the chosen category.
                var layout = string.Format("<Layout category=\"{0}\"></Layout>", prompt.Category);

                // Either registration returning false stops the creation here, before the local
                // copy or the list is rebuilt.
                if (!ProjectProperties.AddTemplate(title, layout, null))
                {
                    return;
                }

                if (!ProjectProperties.AddStoryboardType(title))
                {
                    return;
                }

                // The local clone is taken again so it contains the template and type just added
                // through ProjectProperties.
                _projectProps = ProjectProperties.GetCollection().Clone() as PersistedPropertiesCollection;
                _templateProps = _projectProps.GetPPC("Templates", new PersistedPropertiesCollection("properties"));

                LayoutManager.UpdateLayout(title, layout, true);

                // Clearing the list drops the current selection, so the selection made below has
                // no removed item and loads without a save prompt.
                CreateStoryboardLayoutList();

                for (var i = 0; i < StoryboardTypesListBox.Items.Count; i++)
                {
                    // The new item is found by exact name; selecting it loads its layout through
                    // OnStoryboardTypeSelected.
                    if (((StoryboardLayoutItem)StoryboardTypesListBox.Items[i]).Name == title)
                    {
                        StoryboardTypesListBox.SelectedIndex = i;
                        break;
                    }
                }

                ExportConfiguration();
            }
        }

        private void OnStoryboardTypesListBoxKeyUp(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Delete)
            {
                DeleteSelectedItem();
                e.Handled = true;
            }
        }

        private void OnDeleteLayoutClicked(object sender, RoutedEventArgs e)
        {
            DeleteSelectedItem();
        }

        private void OnExitWindow(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void OnSaveSelected(object sender, ExecutedRoutedEventArgs e)
        {
            try
            {
                if (StoryboardTypesListBox.SelectedItem != null)
                {
                    var selectedItem = (StoryboardLayoutItem)StoryboardTypesListBox.SelectedItem;

                    if (selectedItem != null)
                    {
                        Save(selectedItem.Name, LayoutEditor.LayoutString);
                    }
                }
                else
                {
                    MessageBox.Show("No Storyboard Layout selected.", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch (Exception ex)
            {
                Xceed.Wpf.Toolkit.MessageBox.Show("save failed.\n\nError: " + ex.Message, "", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Runs the checks on the UI thread and, if they pass, hands the write to a
        /// BackgroundWorker; returning before IsBusy is set is how callers see that no save began.
        /// </summary>
        private void Save(string propName, string layout)
        {
            if (StateData.Database == null)
            {
                MessageBox.Show("No database exists", "Save Error", MessageBoxButton.OK, MessageBoxImage.Error);

                return;
            }

            if (!LayoutEditor.LayoutIsValid)
            {
                MessageBox.Show("Layout markup contains errors.  Markup must validate before saving.\n\nError: " + LayoutEditor.ValidationErrorMessage, "Validation Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);

                return;
            }

            try
            {
                CheckForErrors(layout);
            }
            catch (Exception ex)
            {
                if (Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message, "Document Error", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation) == MessageBoxResult.Cancel)
                {
                    return;
                }
            }

            // Set before the worker starts, so callers that read IsBusy right after Save know the
            // save is under way.
            _busyIndicator.IsBusy = true;

            using (var worker = new BackgroundWorker())
            {
                worker.DoWork += _save;
                worker.RunWorkerCompleted += OnSaveProcessingWorkerComplete;
                // The baseline category is captured now, because the selection and
                // _initialCategory may change before the worker finishes.
                worker.RunWorkerAsync(new object[] { propName, layout, _initialCategory });
            }
        }

        /// <summary>
        /// Throws when direct child sequencers of the root share an elementType value; any
        /// exception, parse failures included, comes back as a plain Exception carrying only the
        /// message.
        /// </summary>
        private void CheckForErrors(string docText)
        {
            try
            {
                var root = XElement.Parse(docText);

                if (root == null)
                {
                    throw new Exception("XML cannot be parsed.");
                }

                var sequencers = root.Elements("TimeSequencer")
                    .Concat(root.Elements("AudioSequencer"))
                    .Concat(root.Elements("VideoSequencer"))
                    .Concat(root.Elements("Sequencer"));

                foreach (var sequencer in sequencers)
                {
                    // A missing attribute reads as null, so two sequencers that both lack
                    // elementType also count as duplicates. Example: two TimeSequencer children
                    // with elementType="a" give a count of 2 and throw.
                    var matches = sequencers.Where(el => el.Attribute("elementType")?.Value == sequencer.Attribute("elementType")?.Value);

                    if (matches.Count() > 1)
                    {
                        throw new Exception("Multiple sequencers share the same elementType.  It is highly recommended that all sequencers have a unique elementType.  Select OK to proceed with the save (not recommended), or Cancel to continue editing.");
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Runs on the worker thread with arguments in the order name, layout, baseline category;
        /// the result is a five-element array on success and a two-element array (false, message)
        /// on failure.
        /// </summary>
        private void _save(object sender, DoWorkEventArgs e)
        {
            var args = e.Argument as object[];
            var propName = (string)args[0];
            var layout = (string)args[1];
            var initialCategory = (string)args[2];

            try
            {
                var newLayout = RemoveFormatting(layout);
                var templateProps = _templateProps.GetPPC(propName, null);

                // A template missing from the group is created under that name before the layout
                // is written into it.
                if (templateProps == null)
                {
                    _templateProps.SetPPC(propName, new PersistedPropertiesCollection(propName), EncodingTypes.RawDataType);
                    templateProps = _templateProps.GetPPC(propName, null);
                }

                templateProps.SetString("Layout", newLayout, EncodingTypes.RawDataType);

                LayoutManager.UpdateLayout(propName, newLayout, true);

                // Only the first item with the same name gets the compacted layout, so the list
                // matches what was stored.
                foreach (var storyboardLayoutItem in StoryboardTypes)
                {
                    if (storyboardLayoutItem.Name == propName)
                    {
                        storyboardLayoutItem.Layout = newLayout;

                        break;
                    }
                }

                ProjectProperties.SetCollection(_projectProps);
                StateData.Database.Course.SaveProjectProperties(_projectProps);

                // The unformatted layout as the editor held it is returned with the name and
                // baseline for the category comparison.
                e.Result = new object[] { true, "", propName, layout, initialCategory };
            }
            catch (Exception ex)
            {
                e.Result = new object[] { false, ex.Message };
            }
        }

        private void OnSaveProcessingWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            var results = e.Result as object[];
            var success = (bool)results[0];
            var message = (string)results[1];

            // The busy indicator is cleared before the success check so a failed save also gives
            // the window back.
            _busyIndicator.IsBusy = false;

            if (!success)
            {
                MessageBox.Show(message, "Save Error", MessageBoxButton.OK, MessageBoxImage.Error);

                return;
            }

            var categoryChanged = false;

            // Compares the saved text against the baseline taken when the save started, because
            // the editor may already hold another item. RemoveFormatting does not change the
            // category attribute.
            var savedCategory = GetLayoutCategory((string)results[3]);

            // Example: a baseline of "other" and a saved root with category="quiz" give "quiz", so
            // the change is flagged and passed to LessonChanged.
            if (savedCategory != (string)results[4])
            {
                categoryChanged = true;

                // The baseline moves only if the saved item is still the one selected, since it
                // belongs to whatever the editor now holds.
                if ((StoryboardTypesListBox.SelectedItem as StoryboardLayoutItem)?.Name == (string)results[2])
                {
                    _initialCategory = savedCategory;
                }

                CategoryChanged = true;
            }
            else
            {
                CategoryChanged = false;
            }
            
            this.LessonChanged?.Invoke(this, new LessonChangedEventArgs(categoryChanged, true, $"storyboard layout change"));

            HasChanges = false;
            ExportConfiguration();
            
            // Set only by the close prompt; the deferred close happens once the save has finished.
            if (_isClosing)
            {
                Close();
            }
        }

        /// <summary>
        /// Removes the selected type from the list, from the template group and from the
        /// semicolon-separated "StoryboardTypes" value in "General", then stores the clone without
        /// a background worker.
        /// </summary>
        private void DeleteSelectedItem()
        {
            try
            {
                if (StoryboardTypesListBox.SelectedItem != null)
                {
                    var result = MessageBox.Show("Are you sure you want to delete this Storyboard Type?", "Delete Warning", MessageBoxButton.OKCancel, MessageBoxImage.Exclamation);

                    if (result == MessageBoxResult.Cancel)
                    {
                        return;
                    }

                    var selectedItem = (StoryboardLayoutItem)StoryboardTypesListBox.SelectedItem;

                    StoryboardTypes.Remove(selectedItem);
                    _templateProps.Remove(selectedItem.Name);

                    var general = _projectProps.GetPPC("General", new PersistedPropertiesCollection("properties"));
                    // Trimming the outer ';' keeps the split free of empty edge entries. Example:
                    // "A;B;C;" becomes ["A","B","C"].
                    var storyboardTypes = new List<string>(general.GetString("StoryboardTypes", "").Trim(';').Split(';'));

                    if (storyboardTypes.Contains(selectedItem.Name, StringComparer.OrdinalIgnoreCase))
                    {
                        // Names match without regard to case. Example: deleting "b" from
                        // ["A","B","C"] leaves ["A","C"], stored as "A;C;" with the trailing
                        // separator put back.
                        storyboardTypes.RemoveAll(n => n.Equals(selectedItem.Name, StringComparison.OrdinalIgnoreCase));
                        var newStoryboardTypes = string.Join(";", storyboardTypes.ToArray());

                        general.SetString("StoryboardTypes", newStoryboardTypes + ";", EncodingTypes.RawDataType);
                    }

                    if (StoryboardTypes.Count > 0)
                    {
                        StoryboardTypesListBox.SelectedIndex = 0;
                    }

                    ProjectProperties.SetCollection(_projectProps);
                    StateData.Database.Course.SaveProjectProperties(_projectProps);

                    this.LessonChanged?.Invoke(this, new LessonChangedEventArgs(false, true, "unknown reason"));

                    ExportConfiguration();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message);
            }
        }

        /// <summary>
        /// Export failures are shown to the user and not rethrown, so a save or delete already
        /// stored stays in place.
        /// </summary>
        private void ExportConfiguration()
        {
            try
            {
                HelperFunctions.ExportConfigurationFileIfPossible();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Configuration Export Failed", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Builds one item per template name in the "Templates" group; a template with no "Layout"
        /// entry gets an empty layout.
        /// </summary>
        private void CreateStoryboardLayoutList()
        {
            var keys = _templateProps.PropertyNames;

            StoryboardTypes.Clear();

            foreach (var item in keys)
            {
                var templateProps = _templateProps.GetPPC(item, new PersistedPropertiesCollection("properties"));
                StoryboardTypes.Add(new StoryboardLayoutItem(item, templateProps.GetString("Layout", "")));
            }
        }

        /// <summary>
        /// Strips tabs and line breaks, then reparses and writes the XML without indentation.
        /// Example: "&lt;Layout&gt;\n\t&lt;Sequencer /&gt;\n&lt;/Layout&gt;" becomes
        /// "&lt;Layout&gt;&lt;Sequencer /&gt;&lt;/Layout&gt;". If the stripped text does not parse,
        /// the input is returned unchanged, whitespace and all.
        /// </summary>
        private string RemoveFormatting(string layout)
        {
            var newLayout = Regex.Replace(layout, @"\t|\n|\r", "");

            try
            {
                newLayout = XElement.Parse(newLayout).ToString(SaveOptions.DisableFormatting);
            }
            catch (Exception ex)
            {
                System.Console.WriteLine("Could not parse XML element.  Data will be saved with some formatting.\n\nError: " + ex.Message);
                return layout;
            }

            return newLayout;
        }

        /// <summary>
        /// Returns the trimmed category attribute of the root element, and "other" for empty input,
        /// text that fails to parse, a missing root or a blank attribute. Example: category=" quiz
        /// " gives "quiz". With DtdProcessing.Prohibit a document that declares a DTD fails to load
        /// and also gives "other".
        /// </summary>
        public static string GetLayoutCategory(string xmlString)
        {
            if (string.IsNullOrWhiteSpace(xmlString))
            {
                return "other";
            }

            try
            {
                var settings = new System.Xml.XmlReaderSettings
                {
                    DtdProcessing = System.Xml.DtdProcessing.Prohibit,
                    XmlResolver = null
                };

                using (var reader = System.Xml.XmlReader.Create(new System.IO.StringReader(xmlString), settings))
                {
                    var doc = System.Xml.Linq.XDocument.Load(reader, System.Xml.Linq.LoadOptions.None);
                    var layout = doc.Root;

                    if (layout == null)
                    {
                        return "other";
                    }

                    var category = layout.Attribute("category")?.Value;
                    return string.IsNullOrWhiteSpace(category) ? "other" : category.Trim();
                }
            }
            catch
            {
                return "other";
            }
        }

        /// <summary>
        /// A list entry pairing a template name, fixed at construction, with its layout text, which
        /// _save replaces after each successful save.
        /// </summary>
        public class StoryboardLayoutItem
        {
            private string _name = "";
            private string _layout = "";

            public StoryboardLayoutItem(string name, string layout)
            {
                this.Name = name;
                this.Layout = layout;
            }

            public string Name
            {
                get { return _name; }
                private set { _name = value; }
            }

            public string Layout
            {
                get { return _layout; }
                set { _layout = value; }
            }
        }

        #region INotifyPropertyChanged
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raised for StoryboardTypes and HasChanges so bindings to this window, its own
        /// DataContext, refresh.
        /// </summary>
        protected void NotifyPropertyChanged(string info)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #endregion
    }
}
