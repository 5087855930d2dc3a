/*
 * Provides two WPF dialogs that work on the current lesson and the template folder, plus small
 * bindable item types. ProjectStoryboardChooser reads storyboard templates from the system
 * template folder and shows one StoryboardChooserOption per template. After the user continues,
 * the caller reads the checked ones from SelectedStoryboards as StoryboardItem objects.
 * RecoverPurgeStoryboardsDialog lists the storyboards of StateData.Lesson that no lesson map
 * references. It either deletes the selected ones for good or reattaches them under a new
 * container in the default map, then saves the lesson to StateData.Database and raises
 * StoryboardsChanged so other views can update. Both windows bind to themselves and open centered
 * over the main window.
 */
using ImpressionScribe.UserControls;
using Impression.Components;
using Impression.Database;
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.IO;
using Impression.Editors.MapEditors;

namespace ImpressionScribe.Dialogs
{
    /*********************************************************************************/
    /* Supporting Classes */

    /// <summary>
    /// Item for the AvailableMapList.
    /// </summary>
    public class MapItem : INotifyPropertyChanged
    {
        private string _name;
        private bool _isDefault;

        public event PropertyChangedEventHandler PropertyChanged;
        
        public MapItem(string name, bool isDefault)
        {
            _name = name;
            _isDefault = isDefault;
        }
        public MapItem(string name)
        {
            _name = name;
            _isDefault = false;
        }

        public string Name
        {
            get { return _name; }
            set
            {
                if (_name != value)
                {
                    _name = value;
                }
            }
        }
        /// <summary>
        /// Assigning the current value raises nothing; only a real change notifies bindings of
        /// IsDefault.
        /// </summary>
        public bool IsDefault
        {
            get { return _isDefault; }
            set
            {
                if (_isDefault != value)
                {
                    _isDefault = value;
                    RaisePropertyChanged("IsDefault");
                }
            }
        }

        /// <summary>
        /// The null check covers the case where nothing is bound yet and no handler is attached.
        /// </summary>
        private void RaisePropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

    }

    /// <summary>
    /// Classification; used for classifying tally marks.
    /// </summary>
    public class Classification : INotifyPropertyChanged
    {
        private string _name;
        private bool _isDefault;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Both properties notify bindings only on an actual change, so a bound list of
        /// classifications updates when a name or the default flag is edited.
        /// </summary>
        public string Name
        {
            get { return _name; }
            set
            {
                if (_name != value)
                {
                    _name = value;
                    RaisePropertyChanged("Name");
                }
            }
        }
        public bool IsDefault
        {
            get { return _isDefault; }
            set
            {
                if (_isDefault != value)
                {
                    _isDefault = value;
                    RaisePropertyChanged("IsDefault");
                }
            }
        }

        private void RaisePropertyChanged(string propertyName)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

    }
    /// <summary>
    /// Pairs a persisted property collection with the name of one property in it. Both values are
    /// fixed at construction because the setters are private.
    /// </summary>
    public class AdditionActionItem
    {
        public PersistedPropertiesCollection PropertyCollection { get; private set; }
        public String PropertyName { get; private set;  }

        public AdditionActionItem(PersistedPropertiesCollection ppc, String propName)
        {
            PropertyCollection = ppc;
            PropertyName = propName;
        }
    }
    /*********************************************************************************/

    /// <summary>
    /// Interaction logic for ProjectStoryboardChooser.xaml
    /// </summary>
    public partial class ProjectStoryboardChooser : Window, INotifyPropertyChanged
    {
        public ProjectStoryboardChooser()
        {
            InitializeComponent();
            // Binding to itself lets the XAML reach CheckAll, CheckNone and AvailableStoryboards
            // directly.
            this.DataContext = this;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Setting the owner to the main window gives CenterOwner a window to center on.
            Owner = Application.Current.MainWindow;

            // Loading fills the AvailableStoryboardsList panel as a side effect and returns one
            // entry per option, in the same order.
            AvailableStoryboards = CreateAvailableStoryboardList();
        }

        private List<AvailableStoryboard> _availableStoryboards = new List<AvailableStoryboard>();
        public List<AvailableStoryboard> AvailableStoryboards
        {
            get { return _availableStoryboards; }
            set 
            { 
                // Replacing the list also re-raises CheckAll, because the computed check state can
                // differ for a new set of options.
                _availableStoryboards = value;
                NotifyPropertyChanged("AvailableStoryboards");
                NotifyPropertyChanged("CheckAll");
            }
        }

        /// <summary>
        /// Builds a fresh list on each read. Each entry is paired with the panel option at the same
        /// index, and the option's current check state is copied back into the entry. Only checked
        /// entries are kept. For example, with three templates where the user unchecked the second,
        /// the result holds StoryboardItems for the first and third.
        /// </summary>
        public List<StoryboardItem> SelectedStoryboards
        {
            get
            {
                List<StoryboardItem> x = new List<StoryboardItem>();
                for (int i = 0; i < _availableStoryboards.Count; i++)
                {
                    AvailableStoryboard asb = _availableStoryboards[i];
                    // If the panel has fewer children than entries, the entry keeps its stored
                    // IsSelected flag.
                    StoryboardChooserOption opt = i < AvailableStoryboardsList.Children.Count ? AvailableStoryboardsList.Children[i] as StoryboardChooserOption : null;
                    if (opt != null) { asb.IsSelected = opt.IsSelected; }
                    if (asb.IsSelected)
                    {
                        x.Add(new StoryboardItem()
                        {
                            Title = asb.Title,
                            Layout = asb.Layout
                        });
                    }
                }
                return x;
            }
        }

        /// <summary>
        /// Holds one template's title and storyboard-definition markup, plus the check state last
        /// copied from its option.
        /// </summary>
        public class AvailableStoryboard
        {
            public bool IsSelected { get; set; }
            public string Title { get; set; }
            public string Layout { get; set; }
        }

        /* Public Properties */
        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        private bool _checkAll = false;
        /// <summary>
        /// The getter is computed from the panel's options on every read, not from the stored
        /// field.
        /// </summary>
        public bool CheckAll
        {
            
            get { return AllChecked(); }
            set
            {
                // Only true changes the options. Assigning false leaves every option as it is and
                // just raises both notifications so the two header checkboxes re-read their state.
                if (value)
                {
                    foreach (StoryboardChooserOption c in AvailableStoryboardsList.Children)
                    {
                        c.IsSelected = true;
                    }
                }
                _checkAll = value;
                NotifyPropertyChanged("CheckNone");
                NotifyPropertyChanged("CheckAll");
            }
        }

        private bool _checkNone = false;
        public bool CheckNone
        {
            get { return NoneChecked(); }
            set
            {
                if (value)
                {
                    foreach (StoryboardChooserOption c in AvailableStoryboardsList.Children)
                    {
                        c.IsSelected = false;
                    }
                }
                _checkNone = value;
                NotifyPropertyChanged("CheckAll");
                NotifyPropertyChanged("CheckNone");
            }
        }

        /// <summary>
        /// Adds one option to the panel and one entry to the returned list per usable template,
        /// with both starting as selected. Templates that fail to load or have no title are
        /// skipped.
        /// </summary>
        private List<AvailableStoryboard> CreateAvailableStoryboardList()
        {
            List<AvailableStoryboard> ret = new List<AvailableStoryboard>();

            try 
	        {	        
                // Enumerating throws if the folder cannot be read. The outer catch then shows the
                // message and returns whatever was gathered so far.
                foreach (string fileName in Directory.EnumerateFiles(SystemDefaults.SYSTEM_TEMPLATE_FOLDER, "*.template"))
                {
                    HtmlAgilityPack.HtmlDocument template = new HtmlAgilityPack.HtmlDocument();
                    try
                    {
                        // A file that fails to parse is only logged to the console, and the loop
                        // moves on to the next template.
                        template.Load(fileName);
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine(ex.Message);
                        continue;
                    }

                    // preserve done to avoid unknown nodes and create blanks
                    template.OptionWriteEmptyNodes = true;
                    template.OptionOutputOriginalCase = true;

                    // A template without a title is not offered at all.
                    string title = TemplateParser._getTitle(template);
                    if (String.IsNullOrEmpty(title))
                    {
                        continue;
                    }
                    
                    HtmlAgilityPack.HtmlNode node = template.DocumentNode.SelectSingleNode("//storyboard-definition");
                    // When the template has no storyboard-definition element, the layout is an
                    // empty string.
                    StoryboardChooserOption asbcb = new StoryboardChooserOption(title, node==null?"":node.InnerHtml, "Proin vel odio nec ante sollicitudin scelerisque et non enim.", true);
                    // The panel child and the list entry are added together so their indexes stay
                    // aligned, which SelectedStoryboards relies on.
                    AvailableStoryboardsList.Children.Add(asbcb);
                    ret.Add(new AvailableStoryboard() { Title = title, Layout = node == null ? "" : node.InnerHtml, IsSelected = true });
                }                
                return ret;
	        }
	        catch (Exception ex)
	        {
                MessageBox.Show(ex.Message, "Error");
                return ret;
	        }

        }

        /// <summary>
        /// With no options in the panel, both this and NoneChecked return true.
        /// </summary>
        private bool AllChecked()
        {
            foreach ( StoryboardChooserOption c in AvailableStoryboardsList.Children)
            {
                if(!c.IsSelected) { return false; }
            }
            return true;
        }

        private bool NoneChecked()
        {
            foreach ( StoryboardChooserOption c in AvailableStoryboardsList.Children)
            {
                if(c.IsSelected) {return false;}
            }
            return true;
        }

        /// <summary>
        /// Walks _availableStoryboards, which the loader fills with one entry per option.
        /// </summary>
        private void OnStoryboardItemClick(object sender, RoutedEventArgs e)
        {
            foreach (AvailableStoryboard asb in _availableStoryboards)
            {
                // Assigning false here does not uncheck or check anything. It only makes CheckNone
                // and CheckAll raise their notifications.
                if (asb.IsSelected) { CheckNone = false; }
                if (!asb.IsSelected) { CheckAll = false; }
                // Once both computed states are false, a mixed selection is established and the
                // rest of the walk cannot change it.
                if (!CheckAll && !CheckNone) { return; }
            }
        }

        /// <summary>
        /// A true result tells the caller to read SelectedStoryboards. Setting DialogResult throws
        /// when the window was not opened with ShowDialog, and that error is shown before the
        /// window closes.
        /// </summary>
        private void OnContinueClick(object sender, RoutedEventArgs e)
        {
            try
            {
                this.DialogResult = true;
                
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, " Error");
            }
            this.Close();
        }
    }

    /// <summary>
    /// Interaction logic for RecoverPurgeStoryboardsDialog.xaml
    /// </summary>
    public partial class RecoverPurgeStoryboardsDialog : Window, INotifyPropertyChanged
    {
        public RecoverPurgeStoryboardsDialog()
        {
            InitializeComponent();
            this.DataContext = this;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = Application.Current.MainWindow;

            // Fills the grid once at construction.
            DeletedStoryboards = GetUnmappedStoryboards(StateData.Lesson);

            // Rebuilds the list each time the window is activated, so changes to the lesson made
            // while the dialog was in the background show up.
            this.Activated += (s, e) =>
            {                
                RefreshList();
            };
        }

        /// <summary>
        /// Leaves the grid alone when nothing changed, and otherwise swaps in the new rows while
        /// keeping the user's selection.
        /// </summary>
        private void RefreshList()
        {
            if (StateData.Lesson == null) { return; }

            // Refresh the list
            var freshList = GetUnmappedStoryboards(StateData.Lesson);

            // The comparison is order-sensitive. For example, the old list A,B and a fresh list
            // A,B return early, while a fresh list B,A or A,B,C rebuilds the grid.
            if (DeletedStoryboards.Select(d => d.SBID).SequenceEqual(freshList.Select(d => d.SBID))) { return; }

            // Pay attention to what was selected, as refreshing the list really messes it up
            HashSet<string> selected = new HashSet<string>(SelectedSbids());

            // Refresh the list
            DeletedStoryboards = freshList;
            // Forces the grid to lay out the new rows before the old selection is applied to them.
            dgDeletedStoryboards.UpdateLayout();

            // Re-select what was selected
            foreach (var d in freshList.Where(d => selected.Contains(d.SBID)))
            {
                // Rows whose SBID is gone from the fresh list are simply not re-selected.
                dgDeletedStoryboards.SelectedItems.Add(d);
            }
        }

        /// <summary>
        /// OfType skips any selected grid item that is not a DeletedStoryboard row.
        /// </summary>
        private List<string> SelectedSbids()
        {
            return dgDeletedStoryboards.SelectedItems.OfType<DeletedStoryboard>().Select(d => d.SBID).ToList();            
        }

        /// <summary>
        /// One grid row, copied from a storyboard as display strings. SBID is the key used to find
        /// the storyboard again.
        /// </summary>
        public class DeletedStoryboard
        {
            public string Title { get; set; }
            public string Identifier { get; set; }
            public string Type { get; set; }
            public string DeletedDate { get; set; }
            public string DeletedBy { get; set; }
            public string LastModified { get; set; }
            public string SBID { get; set; }
        }

        private ObservableCollection<DeletedStoryboard> _deletedStoryboards = new ObservableCollection<DeletedStoryboard>();
        public ObservableCollection<DeletedStoryboard> DeletedStoryboards
        {
            get
            {
                return _deletedStoryboards;
            }
            set
            {
                _deletedStoryboards = value;
                NotifyPropertyChanged("DeletedStoryboards");
            }
        }

        /* Public Properties */
        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        /// <summary>
        /// Closes the window
        /// </summary>
        private void OnCloseClick(object sender, System.Windows.RoutedEventArgs e)
        {
            this.Close();
        }

        private void OnPurgeClick(object sender, RoutedEventArgs e)
        {
            // Rebuilding the list afterwards drops the purged rows from the grid.
            PurgeSelectedStoryboards();
            DeletedStoryboards = GetUnmappedStoryboards(StateData.Lesson);
        }

        private void OnRecoverClick(object sender, RoutedEventArgs e)
        {
            // The recovered storyboards are now in a map, so the rebuilt list no longer shows
            // them.
            RecoverSelectedStoryboards();
            DeletedStoryboards = GetUnmappedStoryboards(StateData.Lesson);
        }

        /// <summary>
        /// StoryboardsChanged reports added or removed storyboards, and LessonChanged reports that
        /// the lesson itself was modified.
        /// </summary>
        public event StoryboardCollectionChangedEventHandler StoryboardsChanged;
        public event LessonChangedEventHandler LessonChanged;

        /// <summary>
        /// Purges the selected storyboards.  This is a permanent action that cannot be recovered.
        /// </summary>
        private void PurgeSelectedStoryboards()
        {
            if (StateData.Database == null) { return; }
            if (StateData.Lesson == null) { return; }

            // With no database, no lesson or no selection, the method returns before asking the
            // user anything.
            var sbids = SelectedSbids();

            if (sbids.Count == 0) { return; }

            // Only an explicit Yes continues. No leaves the lesson untouched.
            if (MessageBox.Show(this, "If the selected storyboard(s) are purged, they cannot be recovered in the future.  You will be able to undo this change only during your current editing session.\n\nPurge selected item(s)?", "Purge deleted storyboards", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No) { return; }

            StoryboardCollection sbc = new StoryboardCollection();
            // An SBID that no longer resolves in the lesson is skipped and not reported as
            // removed.
            foreach (var sbid in sbids)
            {
                if (StateData.Lesson.Storyboards[sbid] != null) {
                    sbc.Add(StateData.Lesson.Storyboards[sbid]);
                    StateData.Lesson.Storyboards.Remove(sbid);
                }
            }
            // The removed storyboards go in the second argument, with null for the added set.
            StoryboardsChanged?.Invoke(this, new StoryboardCollectionChangedEventArgs(null, sbc, DataChangeTypes.StoryboardDeleted));

            try
            {
                // A failed save is only reported. The storyboards stay removed from the in-memory
                // lesson either way.
                StateData.Database.Lessons.SaveData(StateData.Lesson, true);
            }
            catch (Exception ex)
            {
                Xceed.Wpf.Toolkit.MessageBox.Show(string.Format("Could not save lesson to database.\n\nError: {0}", ex.Message), "Lesson Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        private void RecoverSelectedStoryboards()
        {
            if (StateData.Database == null) { return; }
            if (StateData.Lesson == null) { return; }

            var sbids = SelectedSbids();

            if (sbids.Count == 0) { return; }

            // Collects the recovered storyboards so they can be attached together under the new
            // container.
            LessonMap newMap = new LessonMap();

            // Formatting the timestamp with en-US keeps the container title in the same format
            // whatever the user's culture is.
            CultureInfo cultureUs = new CultureInfo("en-US");
            Storyboard newSBMap = new Storyboard()
            {
                Title = "Recovered - " + DateTime.Now.ToString(cultureUs),
                SBType = "container"
            };

            newSBMap.Identifier = new IdentifierGenerator(StateData.Lesson, StateData.Database).GetNextIdentifier(newSBMap.SBID);            

            // The container is inserted before the default map's first storyboard, so it appears
            // at the top of that map.
            StateData.Lesson.Maps.DefaultMap.InsertBefore(StateData.Lesson.Maps.DefaultMap.FirstStoryboard(StateData.Lesson.Storyboards), newSBMap);
            StateData.Lesson.Storyboards.Add(newSBMap);

            StoryboardCollection sbc = new StoryboardCollection();
            sbc.Add(newSBMap);

            // SBIDs that no longer resolve are skipped, so the container can end up empty.
            foreach ( var sbid in sbids)
            {
                if (StateData.Lesson.Storyboards[sbid] != null)
                {
                    sbc.Add(StateData.Lesson.Storyboards[sbid]);
                    newMap.Append(StateData.Lesson.Storyboards[sbid]);
                }
            }
            // Attaches the collected storyboards as children of the container in the default map.
            // This makes them mapped, so GetUnmappedStoryboards stops listing them.
            StateData.Lesson.Maps.DefaultMap.AppendChild(newSBMap, newMap);

            // The added set reported here contains the new container first, then each recovered
            // storyboard.
            StoryboardsChanged?.Invoke(this, new StoryboardCollectionChangedEventArgs(sbc, null, DataChangeTypes.StoryboardAdded));
            LessonChanged?.Invoke(this, new LessonChangedEventArgs(true, true, "storyboard recovery"));

            try
            {
                // As with purging, a failed save is only reported, and the in-memory changes
                // remain.
                StateData.Database.Lessons.SaveData(StateData.Lesson, true);
            }
            catch (Exception ex)
            {
                Xceed.Wpf.Toolkit.MessageBox.Show(string.Format("Could not save lesson to database.\n\nError: {0}", ex.Message), "Lesson Save Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        /// <summary>
        /// Starts from every storyboard SBID in the lesson and removes each one that appears in any
        /// lesson map. For example, with storyboards A, B and C and maps containing A and C, only B
        /// is returned.
        /// </summary>
        private ObservableCollection<DeletedStoryboard> GetUnmappedStoryboards(Lesson lesson)
        {
            var sbids = lesson.Storyboards.ToSBIDArray(null, true);
            // When there are no SBIDs at all, an empty collection is returned instead of null.
            if (sbids == null) { return new ObservableCollection<DeletedStoryboard>(); }
            var unmapped = new List<string>(sbids);

            foreach ( LessonMap map in lesson.Maps)
            {
                string[] mappedSbs = map.ToArray();
                if (mappedSbs != null)
                {
                    foreach (string s in mappedSbs)
                    {
                        if (unmapped.Contains(s)) { unmapped.Remove(s); }
                    }
                }
            }

            List<DeletedStoryboard> ds = new List<DeletedStoryboard>();
            foreach (string sid in unmapped)
            {
                // An SBID that does not resolve to a storyboard produces no row.
                Storyboard sb = lesson.Storyboards[sid];
                if (sb != null)
                {
                    ds.Add(new DeletedStoryboard()
                    {
                        Title = sb.Title,
                        Identifier = sb.Identifier,
                        Type = sb.SBType,                    
                        DeletedDate = sb.Properties.GetString("DateDeleted", ""),
                        DeletedBy = sb.Properties.GetString("DeletedBy", ""),
                        LastModified = sb.Properties.GetString("LastModified", ""),
                        SBID = sb.SBID

                    });
                }
            }

            return new ObservableCollection<DeletedStoryboard>(ds);
        }

    }
}
