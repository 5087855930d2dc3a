/*
 * Searches the current lesson's storyboards and shows the matches. Checkbox-bound booleans become
 * TextFinderLocations flags, and the FilterWhere text becomes a match type. OnFindClicked runs
 * TextFinder over StateData.Lesson and publishes the storyboard matches through SearchResults.
 * Selecting or double-clicking a result renders its matches into txtResults as indented text and
 * sets the shared StateData.Storyboard. Search history lives in StateData, so it outlives this
 * window.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Input;
using Impression.Components;
using Impression.Persistence;
using System.Collections.ObjectModel;
using System.ComponentModel;
using Impression.DB;
using System.Windows.Controls;
using Impression.Editors;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for FindDialog.xaml
    /// </summary>
    public partial class FindDialog : Window, INotifyPropertyChanged
    {
        #region Constructors

        public FindDialog()
        {
            // Defaults are set before InitializeComponent so the first binding pass reads them.
            // These auto-properties raise no change notification, so later code changes to them
            // are not shown in the UI.
            SearchInTextProperties = true;
            SearchInAssets = true;
            SearchInStoryboardTitle = false;
            SearchInStoryboardType = false;
            SearchInChildElementNames = false;
            SearchInClassification = false;
            FilterWhere = "Contains";
            FilterMatchCase = false;
            FilterUseRawData = true;

            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;
            InitializeComponent();

            // Bind controls to our properties
            this.DataContext = this;

            // Set focus
            cboSearchText.Loaded += (o, args) => { cboSearchText.Focus(); };
        }

        #endregion

        #region Public properties

        public bool SearchInTextProperties { get; set; }
        public bool SearchInAssets { get; set; }
        public bool SearchInStoryboardTitle { get; set; }
        public bool SearchInStoryboardType { get; set; }
        public bool SearchInChildElementNames { get; set; }
        public bool SearchInClassification { get; set; }
        public string FilterWhere { get; set; }
        public bool FilterMatchCase { get; set; }
        public bool FilterUseRawData { get; set; }

        /// <summary>
        /// Null until the first search completes.
        /// </summary>
        protected ObservableCollection<StoryboardMatch> _searchResults;

        /// <summary>
        /// Returns the shared StateData collection, so every FindDialog instance sees and adds to
        /// the same history.
        /// </summary>
        public ObservableCollection<string> PreviousSearches
        {
            get { return StateData.PreviousFindSearches; }
        }

        public ObservableCollection<StoryboardMatch> SearchResults
        {
            get { return _searchResults; }
            set
            {
                _searchResults = value;
                NotifyPropertyChanged("SearchResults");
            }
        }

        protected string _status = string.Empty;
        public string Status
        {
            get { return _status;}
            set
            {
                _status = value;
                NotifyPropertyChanged("Status");
            }
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        #endregion

        #region Event handlers

        private void OnCloseClick(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void OnFindClicked(object sender, RoutedEventArgs e)
        {
            // Starts at None and ORs in each enabled location. The defaults give TextProperties |
            // Assets, and with every box unchecked None is passed.
            TextFinderLocations filterFields = TextFinderLocations.None;

            if (SearchInTextProperties)
                filterFields |= TextFinderLocations.TextProperties;

            if (SearchInAssets)
                filterFields |= TextFinderLocations.Assets;

            if (SearchInStoryboardTitle)
                filterFields |= TextFinderLocations.TitleIdentifier;

            if (SearchInStoryboardType)
                filterFields |= TextFinderLocations.SBType;

            if (SearchInChildElementNames)
                filterFields |= TextFinderLocations.ChildElementNames;

            if (SearchInClassification)
                filterFields |= TextFinderLocations.Classification;

            TextFinderMatchTypes matchType = TextFinderMatchTypes.Contains;
            // The comparison is lowercased, so "Begins With" also matches. "Contains" and any
            // other text fall through to Contains.
            switch (FilterWhere.ToLower())
            {
                case "begins with": matchType = TextFinderMatchTypes.BeginsWith; break;
                case "ends with": matchType = TextFinderMatchTypes.EndsWith; break;
            }

            // Add search text to previous queries (used to populate the combinbox)
            if (!PreviousSearches.Contains(cboSearchText.Text))
                PreviousSearches.Insert(0, cboSearchText.Text);

            Status = "Searching...";
            TextFinder finder = new TextFinder(StateData.ProjectProps);
            FindResults results = finder.FindTextMatches(cboSearchText.Text, StateData.Lesson, filterFields, matchType, FilterMatchCase, FilterUseRawData);
            // A new collection replaces the old one, and the SearchResults setter notifies the
            // bound grid.
            SearchResults = new ObservableCollection<StoryboardMatch>(results.StoryboardMatches);

            // Count is the total number of individual matches; StoryboardMatches.Count is the
            // number of storyboards. For example: "Found 5 matches in 2 storyboards".
            Status = string.Format("Search complete. Found {0} matches in {1} storyboards", results.Count, results.StoryboardMatches.Count);
        }

        private void OnSearchResultSelected(object sender, SelectionChangedEventArgs e)
        {
            // AddedItems is empty when the selection is cleared, and the details pane is emptied
            // in that case.
            if (e.AddedItems.Count > 0)
            {
                StoryboardMatch match = (StoryboardMatch)e.AddedItems[0];
                ShowResultDetails(match);

                // Inform Scribe of matches and selected storyboard
                StateData.Storyboard = match.Storyboard;

            }
            else
            {
                txtResults.Text = "";
                txtResults.Inlines.Clear();
            }
        }

        private void OnResultsMouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Assumes the handler is attached to a DataGrid. A double-click repeats what selection
            // does for the current row.
            DataGrid grid = (DataGrid)sender;
            StoryboardMatch match = grid?.SelectedItem as StoryboardMatch;
            if (match != null)
            {
                ShowResultDetails(match);

                // Inform Scribe of matches and selected storyboard
                StateData.Storyboard = match.Storyboard;

            }
            else
            {
                txtResults.Text = "";
                txtResults.Inlines.Clear();
            }
        }

        #endregion

        #region Protected methods

        /// <summary>
        /// One indentation level is four spaces.
        /// </summary>
        protected const string DEFAULT_INDENTATION = "    ";

        /// <summary>
        /// Attribute match captions are written unindented, each followed by a blank line. Then
        /// "Properties" and "Children" sections get bold headings with their nested matches
        /// indented under them. A null or empty match shows "No results.".
        /// </summary>
        protected void ShowResultDetails(StoryboardMatch storyboardMatch)
        {
            txtResults.Inlines.Clear();

            if ((storyboardMatch == null) || (storyboardMatch.Count == 0))
            {
                txtResults.Inlines.Add(new Run("No results."));
                return;
            }

            Storyboard sb = storyboardMatch.Storyboard;

            if (storyboardMatch.AttributeMatches.Count > 0)
            {
                foreach (PropertyMatch pm in storyboardMatch.AttributeMatches)
                {
                    txtResults.Inlines.Add(pm.Caption + "\n");
                    txtResults.Inlines.Add("\n");
                }
            }

            if (storyboardMatch.PropertyMatches.Count > 0)
            {
                txtResults.Inlines.Add(new Bold(new Run("Properties\n")));
                AddPropertyContainerMatches(sb, storyboardMatch.PropertyMatches, DEFAULT_INDENTATION);
                txtResults.Inlines.Add("\n");
            }

            if (storyboardMatch.ChildrenMatches.Count > 0)
            {
                txtResults.Inlines.Add(new Bold(new Run("Children\n")));
                AddPropertyContainerMatches(sb, storyboardMatch.ChildrenMatches, DEFAULT_INDENTATION);
                txtResults.Inlines.Add("\n");
            }
        }

        /// <summary>
        /// Recursive renderer. A container match is printed bold at the current padding, and its
        /// contents recurse with one more level; a leaf is printed one level deeper than the
        /// padding. Starting from 4 spaces, a top-level leaf sits at 8, a container heading at 4,
        /// and that container's leaves at 12.
        /// </summary>
        protected void AddPropertyContainerMatches(Storyboard sb, PropertyContainerMatch container, string indentationPadding)
        {
            if ((container == null) || (container.Count == 0))
                return;

            foreach (PropertyMatch m in container.PropertyMatches)
            {
                // The SetMatchCaption overload is chosen by static type, so the explicit cast is
                // needed to reach the container version.
                if (m is PropertyContainerMatch)
                    SetMatchCaption(sb, (PropertyContainerMatch)m);
                else
                    SetMatchCaption(sb, m);

                if (m is PropertyContainerMatch)
                {
                    txtResults.Inlines.Add(new Bold(new Run(indentationPadding + m.Caption + "\n")));
                    AddPropertyContainerMatches(sb, (PropertyContainerMatch)m, DEFAULT_INDENTATION + indentationPadding);
                }
                else
                {
                    txtResults.Inlines.Add(new Run(DEFAULT_INDENTATION + indentationPadding + m.Caption + "\n"));
                }
            }
        }

        /// <summary>
        /// A caption is computed only once; a preset caption is kept. Precedence: a canvasElement
        /// uses its container name; a child element becomes "Element " plus the property name;
        /// otherwise the property name if present, else the container name.
        /// </summary>
        protected void SetMatchCaption(Storyboard sb, PropertyContainerMatch container)
        {
            // Set container caption
            if (!string.IsNullOrEmpty(container.Caption))
                return;

            // Get caption
            if (container.ElementType == "canvasElement")
                container.Caption = container.ContainerName;
            else if (container.ContainerType == TextFinderContainerTypes.ChildElement)
                container.Caption = "Element " + container.PropertyName;
            else if (!string.IsNullOrEmpty(container.PropertyName))
                container.Caption = container.PropertyName;
            else
                container.Caption = container.ContainerName;
        }

        /// <summary>
        /// Leaf matches with no caption fall back to their property name.
        /// </summary>
        protected void SetMatchCaption(Storyboard sb, PropertyMatch match)
        {
            // Set match caption
            if (!string.IsNullOrEmpty(match.Caption))
                return;

            match.Caption = match.PropertyName;
        }

        #endregion
    }
}
