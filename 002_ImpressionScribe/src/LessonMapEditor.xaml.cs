/*
 * Shows a lesson's maps as a WPF tree of storyboard nodes and lets the user select, add, move,
 * delete, drag, copy, paste and export them. Setting Lesson runs SetLesson, which calls LoadMaps
 * to build one root node per map and fill in its children recursively from the map's order;
 * GetMaps walks the tree back into a LessonMapCollection. A multi-selection set, _mapSelection, is
 * kept beside the tree control's own single selection: gestures update both, and the
 * _selectionGesture and _suppressSelectionChanged flags stop the tree's SelectedItemChanged
 * handler from collapsing the set again. Dragging begins in TreeView_MouseMove, DragOver draws
 * insert-mark adorners, TreeView_Drop records the target, and the move runs once DoDragDrop
 * returns. Edits are reported through the MapChanged, StoryboardMoveComplete, BatchMapChanged and
 * SelectionChanged events.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using cytaRio;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using ImpressionScribe.Properties;
using Color = System.Windows.Media.Color;
using ColorConverter = System.Windows.Media.ColorConverter;
using Cursor = System.Windows.Input.Cursor;
using Cursors = System.Windows.Input.Cursors;
using DataFormats = System.Windows.DataFormats;
using DragEventArgs = System.Windows.DragEventArgs;
using Point = System.Windows.Point;
using Storyboard = Impression.Persistence.Storyboard;
using TabItem = System.Windows.Controls.TabItem;
using TextBox = System.Windows.Controls.TextBox;

using Forms = System.Windows.Forms;

namespace ImpressionScribe {

    public partial class LessonMapEditor : System.Windows.Controls.UserControl, INotifyPropertyChanged    {
        /// <summary>
        /// Backing field for LabelStyle; the setter only stores it and raises a property change.
        /// </summary>
        LabelStyles _labelStyle;
        /// <summary>
        /// During a drag, hovering over a collapsed row expands it after 1200 ms.
        /// TreeViewItem_DragEnter restarts this timer and TreeView_Drop stops it.
        /// </summary>
        DispatcherTimer _expandTimer = new DispatcherTimer() { Interval = TimeSpan.FromMilliseconds(1200) };
        /// <summary>
        /// Holds the Tick handler attached last, so it can be detached before a new one is added.
        /// Only the row hovered most recently is expanded when the timer fires.
        /// </summary>
        EventHandler _expandTickHandler;
        /// <summary>
        /// After a load has re-selected the remembered storyboard, this timer waits 500 ms and then
        /// brings the selected row into view once.
        /// </summary>
        DispatcherTimer _treeviewLoadedDelay = new DispatcherTimer() { Interval = TimeSpan.FromMilliseconds(500) };
        /// <summary>
        /// The collection last passed to LoadMaps; the build loop reads its maps by index.
        /// </summary>
        LessonMapCollection sourceMaps;


        /// <summary>
        /// Root nodes, one per map, in map order. LoadMaps clears and refills this collection, and
        /// FlattenMap and UpdateMapCounts walk it.
        /// </summary>
        ObservableCollection<TreeViewStoryboard> _lessonMaps;
        TreeViewItem _selectedItem;
        /// <summary>
        /// Set while code moves nodes or runs batch operations. While it is true,
        /// _tvw_SelectedItemChanged and the scheduled notifications raise no SelectionChanged, so
        /// the selection the tree passes through in mid-change is not reported.
        /// </summary>
        bool _suppressSelectionChanged;
        
        /// <summary>
        /// Position of the last left press relative to _tvw. An X of int.MinValue means no press is
        /// in progress, and TreeView_MouseMove starts a drag only when X is greater than that.
        /// Mouse-up and lost focus reset it.
        /// </summary>
        Point _lastMouseDown = new Point(int.MinValue, int.MinValue);
        /// <summary>
        /// Control rendered into the drag cursor. It is rebuilt only when the dragged SBID changes,
        /// and TreeView_Drop clears it.
        /// </summary>
        DragPreview _dragPreview;
        TreeViewStoryboard draggedItem;
        /// <summary>
        /// Set by TreeView_Drop while DoDragDrop is still running; TreeView_MouseMove reads it
        /// after DoDragDrop returns to perform the move, then clears it.
        /// </summary>
        Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations> _target;
        /// <summary>
        /// The insert mark drawn last. It is removed from its adorner layer before a new one is
        /// added, so only one mark shows at a time.
        /// </summary>
        TreeViewAdorner _adorner;



        public LessonMapEditor() {
            InitializeComponent();
            // XAML bindings in this control resolve against the control's own properties.
            this.DataContext = this;
            _lessonMaps = new ObservableCollection<TreeViewStoryboard>();            
        }

    
        /// <summary>
        /// Storyboard data looked up by SBID. CreateChildNodesFromMap and UpdateNode read it, so it
        /// must be set before LoadMaps builds nodes; LoadMaps(maps, storyboards) does that.
        /// </summary>
        public StoryboardCollection Storyboards { get; set; }

        public event StoryboardRequestEventHandler StoryboardRequest;
        public event StoryboardDeleteRequestEventHandler DeleteRequest;
        public event MapChangedEventHandler MapChanged;

        /// <summary>
        /// Triggered when the selection changes in the map
        /// </summary>
        public event Impression.Editors.MapEditors.SelectionChangedEventHandler SelectionChanged;


        /// <summary>
        /// Triggered when a storyboard has been moved in the map
        /// </summary>
        public event LessonMapChangedEventHandler StoryboardMoveComplete;

        /// <summary>
        /// Gives the same control as the TreeView property, but typed as a plain TreeView.
        /// </summary>
        public TreeView TVW {
            get { return _tvw; }
        }


        public string SelectedItem {
            get {
                    // Returns "" when several nodes are selected, when the tree has no selection,
                    // or when the tree's node is not in _mapSelection. An ID is reported only when
                    // both selections agree on a single node.
                    return HasMultipleSelection || _tvw.SelectedStoryboard == null
                        || !_mapSelection.Contains(_tvw.SelectedStoryboard) ? "" : _tvw.SelectedStoryboard.SBID;
            }
            // Looks the node up by ID and makes it the sole member of the multi-selection without
            // scheduling a notification, then selects its row in the tree. An ID with no node
            // clears the multi-selection and selects the first map root in the tree instead.
            set {
                TreeViewStoryboard theNode = _tvw.GetNodeByID(value);
                SelectSingle(theNode, false);

                if (theNode == null) {
                    if (_tvw.Items.Count > 0)
                        SelectStoryboardNode(_tvw.Items[0] as TreeViewStoryboard);
                }
                else
                    SelectStoryboardNode(theNode);

                NotifyPropertyChanged("SelectedItem");

                // Raised at once, after the property change, rather than through the
                // Background-priority path used for gestures.
                if (SelectionChanged != null)
                    SelectionChanged(this, new System.EventArgs());

            }
        }


        /// <summary>
        /// Stores a TreeViewItem apart from the tree's own selection. The setter raises a change
        /// for "SelectedItem", not for "SelectedNode".
        /// </summary>
        public TreeViewItem SelectedNode {
            get {
                return _selectedItem;
            }
            set {
                _selectedItem = value;
                NotifyPropertyChanged("SelectedItem");
            }
        }

        public bool Enabled {
            get { return _tvw.IsEnabled; }
            set {
                // Forwards to the tree and raises "Enabled". MoveItem also switches the tree's
                // IsEnabled directly while a move completes, without this notification.
                _tvw.IsEnabled = value;
                NotifyPropertyChanged("Enabled");
            }
        }


        public TreeViewStoryboard SelectedStoryboard {
            get {
                // Gives the tree's selected node only when there is no multi-selection and that
                // node is in _mapSelection; otherwise null. MoveItem, RequestDelete, DeleteItem
                // and RequestUpdate without an ID act on this node.
                return !HasMultipleSelection && _mapSelection.Contains(_tvw.SelectedStoryboard)
                    ? _tvw.SelectedStoryboard : null;
            }
        }


        public ObservableCollection<TreeViewStoryboard> LessonMaps {
            get { return _lessonMaps; }
            // Replaces the whole collection reference and raises "LessonMaps"; nodes are not
            // copied across.
            set {
                _lessonMaps = value;
                NotifyPropertyChanged("LessonMaps");
            }
        }


        /// <summary>
        /// True only when the clipboard holds text that Lesson.FromXml turns into a non-null
        /// lesson. Any exception while parsing gives false. The text is parsed again on each read.
        /// </summary>
        public bool HasClipboardStoryboard {
            get {
                Lesson lesson;
                IDataObject iData = Clipboard.GetDataObject();

                if (iData.GetDataPresent(DataFormats.Text)) {
                    try {
                        lesson = Lesson.FromXml((string)iData.GetData(DataFormats.Text));
                        if (lesson == null) return false;
                        return true;
                    }
                    catch {
                        return false;
                    }
                }
                else return false;
            }
        }


        public Lesson Lesson {
            get { return (Lesson)GetValue(LessonProperty); }
            set { SetValue(LessonProperty, value); }
        }

        /// <summary>
        /// Adds this control as an owner of LessonMapController's Lesson property and registers
        /// OnLessonChanged, so every change of the value rebuilds the tree.
        /// </summary>
        public static readonly DependencyProperty LessonProperty =
            UserControls.LessonMapController.LessonProperty.AddOwner(typeof(LessonMapEditor), new FrameworkPropertyMetadata(OnLessonChanged));

        static void OnLessonChanged(DependencyObject d, DependencyPropertyChangedEventArgs e) {
            (d as LessonMapEditor).SetLesson();
        }

        /// <summary>
        /// A null lesson clears the tree by loading empty collections, with no wait cursor.
        /// Otherwise the maps and storyboards are loaded, the wait cursor is shown, and the
        /// LayoutUpdated handler is hooked so the selection is restored after the rows are
        /// generated.
        /// </summary>
        void SetLesson() {
            if (Lesson == null) {
                LoadMaps(new LessonMapCollection(), new StoryboardCollection());
                return;
            }

            LoadMaps(Lesson.Maps, Lesson.Storyboards);

            Mouse.OverrideCursor = Cursors.Wait;
            // The wait cursor stays until the tree has been generated - see OnLayoutUpdatedAfterLoad.
            _tvw.LayoutUpdated += OnLayoutUpdatedAfterLoad;

        }


        public bool ShowDefaultMapOnly { get; set; }

        public LabelStyles LabelStyle {
            get { return _labelStyle; }
            set {
                _labelStyle = value;
                NotifyPropertyChanged("LabelStyle");
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Raises PropertyChanged with the given name if any handler is attached.
        /// </summary>
        protected void NotifyPropertyChanged(String info) {
            if (PropertyChanged != null) {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }

        /// <summary>
        /// Forwards to the tree's own flag. Drag start, CanDrop, MoveStoryboard and the batch
        /// operations all check it.
        /// </summary>
        public bool ReadOnly {
            get { return _tvw.ReadOnly; }
            set { _tvw.ReadOnly = value; }
        }

        public TreeViewEx TreeView {
            get { return _tvw; }
        }


        /// <summary>
        /// Walks the visual tree upward and stops at the first TreeViewItem or TreeView. For a
        /// nested row this is its parent row's container; for a top-level row it is the tree
        /// itself.
        /// </summary>
        public ItemsControl GetSelectedTreeViewItemParent(TreeViewItem item) {
            //get the parent ItemsControl of the item

            DependencyObject parent = VisualTreeHelper.GetParent(item);

            while (!(parent is TreeViewItem || parent is TreeView))
                parent = VisualTreeHelper.GetParent(parent);

            return parent as ItemsControl;
        }


        public void ExpandAll() {
            _tvw.ExpandAll();
        }


        public void CollapseAll() {
            _tvw.CollapseAll();
        }


        public void CheckAll() {
        }

        public void UncheckAll() {
        }



        /// <summary>
        /// With a multi-selection the batch rules in CanMoveSelection decide. Otherwise a single
        /// SelectedStoryboard is required and the tree's rules for its selected node decide.
        /// </summary>
        public bool CanMoveItem(Impression.Editors.MapEditors.MoveTypes moveType) {
            if (HasMultipleSelection) return CanMoveSelection(moveType);
            return SelectedStoryboard != null && _tvw.CanMoveNode(moveType);
        }


        /// <summary>
        /// Does not check the selection; the tree's CanMoveNode decides for whatever node the ID
        /// finds.
        /// </summary>
        public bool CanMoveItem(string storyboardID, Impression.Editors.MapEditors.MoveTypes moveType) {
            return _tvw.CanMoveNode(_tvw.GetNodeByID(storyboardID), moveType);
        }


        /// <summary>
        /// A multi-selection moves as a batch; otherwise the single selected node moves by its ID.
        /// </summary>
        public bool MoveItem(Impression.Editors.MapEditors.MoveTypes moveType) {
            if (HasMultipleSelection) return MoveSelection(moveType);
            if (SelectedStoryboard == null) return false;
            return MoveItem(SelectedStoryboard.SBID, moveType);
        }


        public bool MoveItem(string storyboardID, Impression.Editors.MapEditors.MoveTypes moveType) {
            // The flag is raised before the move, so selection changes during the reorder are not
            // reported. On success it stays raised until OnMapChangedWorkerComplete clears it.
            _suppressSelectionChanged = true;
            TreeViewStoryboard node = _tvw.GetNodeByID(storyboardID);

            // On success the moved node is re-selected and the tree is disabled, so no second move
            // can start before the completion handler has run.
            if (_tvw.MoveNode(node, moveType)) {
                SelectStoryboardNode(node);

                _tvw.IsEnabled = false;
                // DoWork runs OnMapChanged on a pool thread. RunWorkerCompleted is handled on the
                // thread that started the worker, here the UI thread. The args array carries the
                // move type and the node's SBID.
                using (BackgroundWorker bw = new BackgroundWorker()) {
                    bw.DoWork += OnMapChanged;
                    bw.RunWorkerCompleted += OnMapChangedWorkerComplete;
                    object[] args = new object[2] { moveType, node.SBID };
                    bw.RunWorkerAsync(args);
                }
                return true;
            }
            else _suppressSelectionChanged = false;

            _tvw.IsEnabled = true;
            return false;

        }


        /// <summary>
        /// Re-enables the tree, reads the move type and SBID back from the worker result, and
        /// re-selects the node by its ID. The suppression flag is cleared before the events are
        /// raised: first SelectionChanged, then MapChanged with the move description, then
        /// StoryboardMoveComplete with cloned maps, cloned storyboards and the moved storyboard.
        /// </summary>
        void OnMapChangedWorkerComplete(object sender, RunWorkerCompletedEventArgs e) {
            _tvw.IsEnabled = true;
            object[] data = e.Result as object[];
            Impression.Editors.MapEditors.MoveTypes moveType = (Impression.Editors.MapEditors.MoveTypes)data[0];
            string sbid = data[1] as string;

            LessonMapCollection oldMap = Lesson.Maps.Clone() as LessonMapCollection;
            TreeViewStoryboard node = _tvw.GetNodeByID(sbid);
            this.SelectStoryboardNode(node);
            _suppressSelectionChanged = false;

            if (SelectionChanged != null)
                SelectionChanged(this, new System.EventArgs());



            if (MapChanged != null)
                MapChanged(this, new MapChangedEventArgs(ChangeTypes.Move, SupportMethods.GetMoveDescription(moveType)));

            // Trigger moveComplete event

            LessonMapCollection newMap = Lesson.Maps.Clone() as LessonMapCollection;
            Storyboard sb = Lesson.Storyboards[sbid];


            if (StoryboardMoveComplete != null)
                StoryboardMoveComplete(this, new LessonMapChangedEventArgs(newMap, oldMap, Lesson.Storyboards.Clone() as StoryboardCollection, sb,
                                                                           Impression.Components.DataChangeTypes.SortOrder));

        }


        /// <summary>
        /// Runs on the worker thread: it waits one second and hands the move type and SBID back
        /// unchanged as the result. The move itself was already made on the UI thread in MoveItem.
        /// </summary>
        void OnMapChanged(object sender, DoWorkEventArgs e) {
            System.Threading.Thread.Sleep(1000);
            object[] data = e.Argument as object[];

            Impression.Editors.MapEditors.MoveTypes moveType = (Impression.Editors.MapEditors.MoveTypes)data[0];
            string sbid = data[1] as string;
            e.Result = new object[2] { moveType, sbid };
        }


        /// <summary>
        /// Only root nodes are refreshed here; UpdateNode refreshes the count of each child node it
        /// updates.
        /// </summary>
        public void UpdateMapCounts() {
            foreach (TreeViewStoryboard node in _lessonMaps) {
                node.UpdateCount();
            }
        }



        public void RequestUpdate() {
            if (SelectedStoryboard != null)
                RequestUpdate(SelectedStoryboard.SBID);
        }


        /// <summary>
        /// Refreshes the labels, type, category and count of this one node from its storyboard, not
        /// of its children.
        /// </summary>
        public void RequestUpdate(string sbid) {
            TreeViewStoryboard node = _tvw.GetNodeByID(sbid);
            UpdateNode(node, false);
        }


        public void RequestDelete() {
            if (SelectedStoryboard != null)
                RequestDelete(SelectedStoryboard.SBID);
        }


        /// <summary>
        /// Builds the request with the node's child count; a node with 3 children gives hasChildren
        /// true and a count of 3. DeleteRequest handlers may set Cancel or change SBID and
        /// DeleteChildren, and the delete uses the values left in the args.
        /// </summary>
        public void RequestDelete(string sbid) {
            if (!CanDeleteItem(sbid)) return;

            int cc = _tvw.GetNodeByID(sbid).ChildCount;
            bool hasChildren = cc > 0;

            StoryboardDeleteRequestEventArgs e = new StoryboardDeleteRequestEventArgs(sbid, hasChildren, cc);
            e.Cancel = false;

            if (DeleteRequest != null) DeleteRequest(this, e);
            if (!e.Cancel)
                DeleteItem(e.SBID, e.DeleteChildren);
        }


        /// <summary>
        /// Keeps the current Storyboards. Unlike SetLesson it shows no wait cursor, but the hooked
        /// handler clears the cursor when it unhooks.
        /// </summary>
        public void RefreshMaps(LessonMapCollection maps) {
            LoadMaps(maps);

            // Re-select the stored/last storyboard after the refreshed tree has been generated.
            _tvw.LayoutUpdated += OnLayoutUpdatedAfterLoad;

        }

        public void LoadMaps(LessonMapCollection maps, StoryboardCollection storyboards) {
            // Must come first, because CreateChildNodesFromMap looks each map ID up in
            // Storyboards.
            Storyboards = storyboards;
            LoadMaps(maps);
        }

        public void LoadMaps(LessonMapCollection maps) {
            // Expansion is captured as IDs before the nodes are cleared. The rebuilt nodes are new
            // objects, so ExpandNodesByID restores expansion by matching IDs.
            _tvw.CaptureExpansionState();
            string[] expNodes = _tvw.GetNodeIDs(_tvw.ExpandedNodes, false);

            string lastSelectedSBID = SelectedStoryboard != null ? SelectedStoryboard.SBID : "";

            // A null collection leaves the tree as it is and only raises SelectionChanged when
            // something was selected.
            if (maps == null) {
                if (!string.IsNullOrEmpty(lastSelectedSBID) && SelectionChanged != null)
                    SelectionChanged(this, new System.EventArgs());
                return;
            }

            // The selection is emptied silently before the nodes are cleared, so _mapSelection
            // never holds nodes of the old tree.
            SelectSingle(null, false);
            LessonMaps.Clear();
            sourceMaps = maps;

            for (int i = 0; i < sourceMaps.Length; i++) {
                LessonMap map = sourceMaps[i];
                // A root gets the map name as title, a new GUID as ID on each load and the type
                // "_root". It has no parent, which is how the rest of the code recognises a map
                // root, and it has no storyboard in Storyboards. Its expansion comes from
                // IsExpanded here, not from the saved IDs.
                TreeViewStoryboard rootNode = new TreeViewStoryboard(map.Name, Guid.NewGuid().ToString("D"), "_root", "container", null, null);
                rootNode.IsExpanded = true;
                LessonMaps.Add(rootNode);
                CreateChildNodesFromMap(rootNode, map);
            }

            _tvw.ExpandNodesByID(expNodes);

        }


        public void RefreshMap() {
            // Rebuilds the nodes from the tree's current order by writing it to maps and loading
            // them back.
            LoadMaps(GetMaps());
        }


        /// <summary>
        /// One LessonMap per root, in tree order. The default is the first map whose trimmed name
        /// equals "primary" in any case, else the first map: maps " Primary " and "Extra" give "
        /// Primary "; maps "A" and "B" give "A". An empty tree gives an empty collection with
        /// DefaultMap left unset.
        /// </summary>
        public LessonMapCollection GetMaps() {
            LessonMapCollection maps = new LessonMapCollection();

            if (_tvw.Items.Count > 0) {

                foreach (TreeViewStoryboard mapNode in _tvw.Items) {
                    LessonMap map = GetMapOf(mapNode);
                    maps.Add(map);
                }

                // Set default map
                LessonMap def = maps.FirstOrDefault(m => string.Equals(m.Name?.Trim(), "primary", StringComparison.OrdinalIgnoreCase))
                                ?? maps.FirstOrDefault();
                if (def != null)
                    maps.DefaultMap = def;
            }
            return maps;
        }


        /// <summary>
        /// With nothing selected the result is an empty map; a selected root gives its whole map.
        /// For a selected child, includeSelected false gives only its descendants, and true gives a
        /// new map with the selected node at top level and its descendants appended under it.
        /// </summary>
        public LessonMap GetMapOfDescendants(bool includeSelected) {
            TreeViewStoryboard root = GetSelectedItemMapNode();
            LessonMap map = null;

            if (root == null) map = new LessonMap();
            else if (_tvw.SelectedStoryboard.Parent == null)
                map = GetMapOf(_tvw.SelectedStoryboard);
            else if (!includeSelected) {
                map = GetMapOf(root).GetMapOfDescendants(_tvw.SelectedStoryboard.SBID);
            }
            else {
                map = new LessonMap(root.Title);
                map.Append(_tvw.SelectedStoryboard.SBID);
                map.AppendChild(_tvw.SelectedStoryboard.SBID, GetMapOf(root).GetMapOfDescendants(_tvw.SelectedStoryboard.SBID));
            }

            return map;
        }


        /// <summary>
        /// Top-level children are added with Append and deeper levels with AppendChild, depth-first
        /// in child order, so the map keeps the tree's exact order.
        /// </summary>
        protected LessonMap GetMapOf(TreeViewStoryboard mapNode) {
            LessonMap map = new LessonMap(mapNode.Title);
            foreach (TreeViewStoryboard node in mapNode.Children) {
                map.Append(node.SBID);
                AppendChildNodesToMap(node, map);
            }
            return map;
        }


        /// <summary>
        /// The walk starts at the map's first ID when the parent is a root, and at the first child
        /// of the parent's SBID otherwise. It then steps through siblings with NextSiblingOf. An ID
        /// with no storyboard is skipped together with its whole subtree, since no node is made and
        /// the recursion never enters it.
        /// </summary>
        protected void CreateChildNodesFromMap(TreeViewStoryboard parentNode, LessonMap map) {
            if (parentNode == null || map == null) return;

            string id = "";
            if (parentNode.Parent == null)
                id = map.FirstSBID();
            else
                id = map.FirstChildOf(parentNode.SBID);

            while (!string.IsNullOrEmpty(id)) {
                Storyboard sb = Storyboards[id];

                if (sb == null) {
                    id = map.NextSiblingOf(id);
                    continue;
                }

                // A storyboard whose category holds the raw value -1 and whose type is "container"
                // in any case is changed to Container on the storyboard object itself, before its
                // node is made.
                if (sb.Category == (StoryboardCategories)(-1) && sb.SBType.ToLower() == "container")
                    sb.Category = StoryboardCategories.Container;



                TreeViewStoryboard newNode = new TreeViewStoryboard(sb.Title, sb.SBID, sb.SBType, sb.Category.ToString(), parentNode, sb.Identifier);
                parentNode.Children.Add(newNode);
                // Children are not updated here, because the recursive call that follows builds
                // and updates them.
                UpdateNode(newNode, false);
                CreateChildNodesFromMap(newNode, map);
                id = map.NextSiblingOf(id);

            }
        }


        /// <summary>
        /// Walks from the first child along NextItem, adding each child under the parent's SBID and
        /// then its own subtree, so the map gets a depth-first copy of the order.
        /// </summary>
        protected void AppendChildNodesToMap(TreeViewStoryboard parentNode, LessonMap map) {
            if (parentNode == null || map == null) return;
            if (parentNode.Children.Count == 0) return;

            TreeViewStoryboard node = parentNode.Children.First();
            while (node != null) {
                map.AppendChild(parentNode.SBID, node.SBID);
                AppendChildNodesToMap(node, map);
                node = node.NextItem;
            }
        }


        /// <summary>
        /// Finds the top level map node (node.Parent == null) for the selected node
        /// </summary>
        /// <returns></returns>
        protected TreeViewStoryboard GetSelectedItemMapNode() {
            TreeViewStoryboard node = _tvw.SelectedItem as TreeViewStoryboard;
            if (node == null) return null;
            while (node.Parent != null) node = node.Parent;
            return node;
        }


        /// <summary>
        /// Title of the root above the tree's selected item, or "" when nothing is selected.
        /// </summary>
        public string SelectedMapName {
            get {
                TreeViewStoryboard node = GetSelectedItemMapNode();
                if (node != null) return node.Title;
                return "";
            }
        }


        public void UpdateItem(Impression.Persistence.Storyboard sb) {
            if (sb != null)
                UpdateItem(sb.SBID, sb.Title, sb.Identifier, sb.SBType);
        }


        /// <summary>
        /// An unknown ID is ignored. Only Title and Identifier are rebuilt, both through
        /// GetNodeText with the given values; the node's type and category stay as they are.
        /// </summary>
        public void UpdateItem(string sbid, string title, string identifier, string sbType) {
            TreeViewStoryboard node = _tvw.GetNodeByID(sbid);
            if (node == null) return;

            node.Title = SupportMethods.GetNodeText(sbid, title, identifier, LabelStyles.Title);
            node.Identifier = SupportMethods.GetNodeText(sbid, title, identifier, LabelStyles.Identifier);
            NotifyPropertyChanged("LessonMaps");
        }


        /// <summary>
        /// Does nothing for an empty ID, for an empty tree or when a node with this ID already
        /// exists, so these add paths never put one ID into the tree twice. Any exception is shown
        /// in a message box.
        /// </summary>
        public void AddItem(string sbid, bool selectAfterAdd = true) {
            if (string.IsNullOrEmpty(sbid) || _tvw.Items.Count == 0) return;

            // If node already exists, don't add another.
            if (_tvw.GetNodeByID(sbid) != null) return;

            try {
                TreeViewStoryboard selectedNode = _tvw.SelectedStoryboard;
                if (selectedNode == null) selectedNode = _tvw.Items[0] as TreeViewStoryboard;

                // With no selection the first root is used. A root, selected or chosen this way,
                // gets the new node as its last child.
                if (selectedNode.Parent == null)
                    AddItemAsChild(sbid, selectAfterAdd);
                else {
                    // The node starts with empty labels; UpdateNode fills them in from the
                    // storyboard.
                    TreeViewStoryboard newNode = new TreeViewStoryboard("", sbid, "", "", selectedNode.Parent, null);
                    // Inserted just after the selected node: among siblings [A, B, C] with B
                    // selected, the result is [A, B, new, C].
                    selectedNode.Parent.Children.Insert(selectedNode.Parent.Children.IndexOf(selectedNode) + 1, newNode);
                    UpdateNode(newNode, false);

                    if (MapChanged != null)
                        MapChanged(this, new MapChangedEventArgs(ChangeTypes.Add, SupportMethods.GetAddDescription()));
                    UpdateRootCounts();

                    if (selectAfterAdd) {
                        SelectAddedNode(newNode);
                    }
                    else {
                        _tvw.SelectedNode?.BringIntoView();
                    }
                }
            }
            catch (Exception ex) {
                Xceed.Wpf.Toolkit.MessageBox.Show("Could not add item.\n\nError: " + ex.Message, "Lesson Tree Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }


        /// <summary>
        /// Same guards as AddItem. The node always goes at the end of the selected node's children,
        /// or of the first root when nothing is selected.
        /// </summary>
        public void AddItemAsChild(string sbid, bool selectAfterAdd = true) {
            if (string.IsNullOrEmpty(sbid) || _tvw.Items.Count == 0) return;

            // If node already exists, don't add another.
            if (_tvw.GetNodeByID(sbid) != null) return;

            try {
                TreeViewStoryboard selectedNode = _tvw.SelectedStoryboard;
                if (selectedNode == null) selectedNode = _tvw.Items[0] as TreeViewStoryboard;

                TreeViewStoryboard newNode = new TreeViewStoryboard("", sbid, "", "", selectedNode, null);
                selectedNode.Children.Insert(selectedNode.Children.Count, newNode);
                UpdateNode(newNode, false);

                if (MapChanged != null)
                    MapChanged(this, new MapChangedEventArgs(ChangeTypes.Add, SupportMethods.GetAddDescription()));
                UpdateRootCounts();

                if (selectAfterAdd) {
                    SelectAddedNode(newNode);
                }
                else {
                    var item = _tvw.ContainerFromItem(newNode);
                    if (item != null) item.BringIntoView();
                }
            }
            catch (Exception ex) {
                Xceed.Wpf.Toolkit.MessageBox.Show("Could not add item.\n\nError: " + ex.Message, "Lesson Tree Error", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Selection is posted at Loaded priority so WPF can create the new row's container first.
        /// </summary>
        private void SelectAddedNode(TreeViewStoryboard newNode) {
            if (newNode == null) return;

            // Give WPF a chance to create the tree item first
            Dispatcher.BeginInvoke(new Action(() => {
                SelectStoryboardNode(newNode);
                this.NotifyPropertyChanged("SelectedItem");
            }), System.Windows.Threading.DispatcherPriority.Loaded);
        }

        /// <summary>
        /// Expands every ancestor and forces a layout pass so the container exists, then selects it
        /// in the tree. If it is still missing, one retry is posted at ContextIdle with
        /// retryIfMissing false, so at most two attempts are made. _mapSelection is not touched.
        /// </summary>
        private void SelectStoryboardNode(TreeViewStoryboard node, bool retryIfMissing = true) {
            if (node == null) return;

            ExpandAncestors(node);
            _tvw.UpdateLayout();

            var item = _tvw.ContainerFromItem(node);
            if (item != null) {
                _tvw.SelectedNode = item;
                item.BringIntoView();
                return;
            }

            if (retryIfMissing) {
                // Retry after layout catches up
                Dispatcher.BeginInvoke(new Action(() => {
                    SelectStoryboardNode(node, false);
                    this.NotifyPropertyChanged("SelectedItem");
                }), System.Windows.Threading.DispatcherPriority.ContextIdle);
            }
        }

        /// <summary>
        /// Sets IsExpanded on each ancestor node and on its container when one exists, walking up
        /// to the map root.
        /// </summary>
        private void ExpandAncestors(TreeViewStoryboard node) {
            var parent = node.Parent;
            while (parent != null) {
                parent.IsExpanded = true;

                var parentItem = _tvw.ContainerFromItem(parent);
                if (parentItem != null)
                    parentItem.IsExpanded = true;

                parent = parent.Parent;
            }
        }

        /// <summary>
        /// Refreshes root counts through ItemsSource; when no source is set nothing happens.
        /// </summary>
        private void UpdateRootCounts() {
            if (_tvw.ItemsSource == null) return;

            foreach (TreeViewStoryboard root in _tvw.ItemsSource)
                root.UpdateCount();
        }


        public bool CanDeleteItem() {
            if (SelectedStoryboard == null) return false;
            return CanDeleteItem(SelectedStoryboard.SBID);
        }


        /// <summary>
        /// The tree's CanDeleteNode decides for whatever node the ID finds.
        /// </summary>
        public bool CanDeleteItem(string sbid) {
            return _tvw.CanDeleteNode(_tvw.GetNodeByID(sbid));
        }


        public bool DeleteItem(bool deleteChildren = false) {
            if (SelectedStoryboard == null) return false;
            return DeleteItem(SelectedStoryboard.SBID, deleteChildren);
        }


        /// <summary>
        /// The selected ID is recorded before the delete, so the code can tell afterwards whether
        /// the tree moved its selection. The delete description gets the node's child count when
        /// children are deleted and 0 otherwise: a node with 2 children deleted with them gives
        /// GetDeleteDescription(2). Any exception returns false.
        /// </summary>
        public bool DeleteItem(string sbid, bool deleteChildren) {
            if (!CanDeleteItem(sbid)) return false;
            try {
                int orphans = 0;
                string sbidx = _tvw.SelectedStoryboard.SBID;
                TreeViewStoryboard node = _tvw.GetNodeByID(sbid);

                if (deleteChildren) orphans = node.ChildCount;

                _tvw.DeleteNode(node, deleteChildren);

                bool changed = _tvw.SelectedStoryboard.SBID != sbidx;
                node = _tvw.SelectedStoryboard;

                if (MapChanged != null)
                    MapChanged(this, new MapChangedEventArgs(ChangeTypes.Delete, SupportMethods.GetDeleteDescription(orphans)));


                // SelectionChanged is raised only when the tree's selected ID differs from the one
                // recorded before the delete.
                if (changed && _tvw.SelectedStoryboard == node)
                    if (SelectionChanged != null)
                        SelectionChanged(this, new System.EventArgs());

            }
            catch {
                return false;
            }
            return true;
        }


        /// <summary>
        /// Runs on LayoutUpdated after a load. When the lesson holds the remembered storyboard, it
        /// is selected; once SelectedItem reads back non-empty, the handler unhooks, clears the
        /// cursor and starts the scroll-into-view timer. If SelectedItem comes back empty, the
        /// handler stays hooked and tries again on the next layout pass, keeping the wait cursor.
        /// With no remembered ID it just unhooks.
        /// </summary>
        void OnLayoutUpdatedAfterLoad(object sender, EventArgs e) {

            if (Lesson == null) {
                Mouse.OverrideCursor = null;
                _tvw.LayoutUpdated -= OnLayoutUpdatedAfterLoad;
                return;
            }


            // This is how the selection is loaded.
            if (!string.IsNullOrEmpty(Settings.Default.LastSelected) && Lesson.Storyboards.Contains(Settings.Default.LastSelected)) {
                SelectedItem = Settings.Default.LastSelected ?? Lesson?.Maps.DefaultMap?.FirstID() ?? "";
                if (!string.IsNullOrEmpty(SelectedItem)) {
                    Mouse.OverrideCursor = null;
                    _tvw.LayoutUpdated -= OnLayoutUpdatedAfterLoad;
                    // Attached here on each successful load and detached again inside its own Tick
                    // handler.
                    _treeviewLoadedDelay.Tick += OnTreeviewLoadedDelayTick;
                    _treeviewLoadedDelay.Start();
                    return;
                }
            }
            else {
                Mouse.OverrideCursor = null;
                _tvw.LayoutUpdated -= OnLayoutUpdatedAfterLoad;
            }
        }

        /// <summary>
        /// Runs once: it brings the selected row into view, stops the timer and detaches itself.
        /// </summary>
        void OnTreeviewLoadedDelayTick(object sender, EventArgs e) {
            _tvw.SelectedNode?.BringIntoView();
            _treeviewLoadedDelay.Stop();
            _treeviewLoadedDelay.Tick -= OnTreeviewLoadedDelayTick;
        }


        /// <summary>
        /// Starts at the first root and steps through roots with NextItem, refreshing each root's
        /// children and their subtrees. Roots themselves are skipped, as UpdateNode ignores
        /// parentless nodes.
        /// </summary>
        protected void UpdateNodes() {
            // Don't need to update region header - at this time
            if (_tvw.Items.Count > 0) {

                TreeViewStoryboard regionNode = _tvw.Items[0] as TreeViewStoryboard;

                while (regionNode != null) {
                    foreach (TreeViewStoryboard node in regionNode.Children) {
                        UpdateNode(node, true);
                    }

                    regionNode = regionNode.NextItem;
                }
            }
        }


        protected void UpdateNode(TreeViewStoryboard node, bool updateChildren) {
            // Map roots have no storyboard, so they are left as they are.
            if (node == null || node.Parent == null) return;

            StoryboardRequestEventArgs sbre = new StoryboardRequestEventArgs(node.SBID, null);

            // The storyboard comes from Storyboards when it holds the ID; otherwise
            // StoryboardRequest is raised for a handler to put the storyboard into the args.
            if (Storyboards != null && Storyboards.Contains(node.SBID)) {
                sbre.Storyboard = Storyboards[node.SBID];
            }
            else
                if (StoryboardRequest != null)
                    StoryboardRequest(this, sbre);


            node.Title = SupportMethods.GetNodeText(sbre.Storyboard, LabelStyles.Title);
            node.Identifier = SupportMethods.GetNodeText(sbre.Storyboard, LabelStyles.Identifier);
            node.SBType = sbre.Storyboard.SBType;
            node.Category = sbre.Storyboard.Category.ToString();
            node.UpdateCount();

            // With updateChildren set, the whole subtree is refreshed, walking each level along
            // NextItem.
            if (updateChildren && node.Children.Count > 0) {
                TreeViewStoryboard childNode = node.Children[0];
                while (childNode != null) {
                    UpdateNode(childNode, updateChildren);
                    childNode = childNode.NextItem;
                }
            }
        }


        /// <summary>
        /// Applies the selection gesture of a map-row press and remembers where the press
        /// started so a later drag can be detected.
        /// </summary>
        private void TreeView_PreviewMouseLeftButtonDown(object sender, System.Windows.Input.MouseButtonEventArgs e) {
            this.HandleMapMouseDown(sender, e);
            // Stored after the gesture runs, relative to _tvw, the same reference
            // TreeView_MouseMove measures against.
            _lastMouseDown = e.GetPosition(_tvw);
        }


        /// <summary>
        /// Multi-select: finishes a pending single-select when the press was not a drag.
        /// </summary>
        private void TreeView_PreviewMouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e) {
            this.HandleMapMouseUp();
            // Clears the press so a later move with the button down, but no fresh press, cannot
            // start a drag.
            this._lastMouseDown = new Point(int.MinValue, int.MinValue);
        }


        /// <summary>
        /// A drag starts only when the lesson is editable and not read-only, the left button is
        /// down, the tree's selected node is in _mapSelection and a press was recorded. The pointer
        /// must also have moved more than 10 pixels on either axis: a press at (100, 50) and a move
        /// to (105, 62) differ by 12 in Y, so the drag starts.
        /// </summary>
        void TreeView_MouseMove(object sender, MouseEventArgs e) {
            try {
                if (!ReadOnly && StateData.LessonIsEditable && e.LeftButton == MouseButtonState.Pressed && _tvw.SelectedValue != null
                    && _mapSelection.Contains(_tvw.SelectedStoryboard)
                    && _lastMouseDown.X > int.MinValue) {
                    // Get the current mouse position
                    Point mousePos = e.GetPosition(_tvw);
                    if (Math.Abs(mousePos.X - _lastMouseDown.X) > 10 || Math.Abs(mousePos.Y - _lastMouseDown.Y) > 10) {
                        // Multi-select: the press has become a drag, so this is not a single click.
                        this._pendingSingleClick = null;

                        draggedItem = _tvw.SelectedStoryboard;

                        if (draggedItem != null) {
                            // Drag preview: shows the storyboard icon, type and title being moved.
                            if (_dragPreview == null || _dragPreview.SBID != draggedItem.SBID) {
                                _dragPreview = new DragPreview();
                                _dragPreview.SBID = draggedItem.SBID;
                                _dragPreview.SetIcon(draggedItem.Category);
                                _dragPreview._type.Text = draggedItem.SBType;
                                _dragPreview._title.Text = draggedItem.Title;
                            }

                            // DoDragDrop returns only when the drag ends; DragOver, Drop and
                            // GiveFeedback run while it waits. Afterwards a Move effect plus the
                            // _target that TreeView_Drop recorded, on a different node, triggers
                            // the move.
                            DragDropEffects de = DragDrop.DoDragDrop(_tvw, _tvw.SelectedValue, DragDropEffects.Move);
                            if (de == DragDropEffects.Move && _target != null && !draggedItem.SBID.ToString().Equals(_target.Item1.SBID.ToString())) {

                                // A multi-selection is dropped as a whole by DropSelection, which
                                // raises its own events.
                                if (HasMultipleSelection) {
                                    DropSelection(_target.Item1, _target.Item2);
                                    _target = null;
                                    draggedItem = null;
                                    return;
                                }

                                if (MoveStoryboard(draggedItem, _target.Item1, _target.Item2)) {
                                    TreeViewStoryboard movedNode = draggedItem;
                                    // Setting SelectedItem by ID re-selects the moved node and
                                    // raises SelectionChanged before the map events.
                                    SelectedItem = movedNode.SBID;

                                    LessonMapCollection oldMap = Lesson.Maps.Clone() as LessonMapCollection;

                                    if (MapChanged != null)
                                        MapChanged(this, new MapChangedEventArgs(ChangeTypes.Move, SupportMethods.GetMoveDescription(MoveTypes.DragDrop)));

                                    LessonMapCollection newMap = Lesson.Maps.Clone() as LessonMapCollection;

                                    if (StoryboardMoveComplete != null)
                                        StoryboardMoveComplete(this, new LessonMapChangedEventArgs(newMap, oldMap,
                                                               Lesson.Storyboards.Clone() as StoryboardCollection, Lesson.Storyboards[_tvw.SelectedStoryboard.SBID],
                                                               Impression.Components.DataChangeTypes.SortOrder));

                                }
                                else
                                    Console.WriteLine("Not Dropped");

                                _target = null;
                                draggedItem = null;
                            }
                        }
                    }
                }
            }
            catch {
                // Any failure during the drag marks the event handled and ends the attempt.
                e.Handled = true;
            }
        }


        #region DragnDrop - Drag Over - Drop

        /// <summary>
        /// Gets the landing node and location. For this control's own drag, CanDrop decides and its
        /// result is shown on the preview. The old mark is removed, then one is drawn for the
        /// location: above, child, below a map root, or below another node.
        /// </summary>
        private void TreeView_DragOver(object sender, DragEventArgs e) {
            Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations> landingInfo = GetDropStoryboardLocation(e);
            if (landingInfo == null) return;

            if (draggedItem != null) {
                bool canDrop = CanDrop(draggedItem, landingInfo.Item1);
                if (_dragPreview != null) _dragPreview.CanDrop = canDrop;
                if (!canDrop) return;
            }

            TreeViewItem item = _tvw.ContainerFromItem(landingInfo.Item1);
            AdornerLayer layer = AdornerLayer.GetAdornerLayer(item);

            if (_adorner != null) layer.Remove(_adorner);

            if (landingInfo.Item2 == TreeViewEx.InsertMarkLocations.AboveNode)
                _adorner = new TreeViewAdorner(item);
            else if (landingInfo.Item2 == TreeViewEx.InsertMarkLocations.ChildNode)
                _adorner = new ChildTreeViewAdorner(item);
            else if (landingInfo.Item1.Parent == null)
                _adorner = new MapRootTreeViewAdorner(item);
            else
                _adorner = new BottomTreeViewAdorner(item);

            AdornerLayer.GetAdornerLayer(item).Add(_adorner);
            e.Handled = true;
        }

        /// <summary>
        /// Only a ContentPresenter source counts. The expand timer is restarted, and a collapsed
        /// row gets a fresh Tick handler that expands it: hovering A and then B within 1200 ms
        /// expands only B.
        /// </summary>
        void TreeViewItem_DragEnter(object sender, DragEventArgs e) {
            if (!(e.Source is ContentPresenter)) return;
            TreeViewStoryboard currCategory = ((ContentPresenter)e.Source).Content as TreeViewStoryboard;
            TreeViewItem item = _tvw.ContainerFromItem(currCategory);

            if (_expandTimer.IsEnabled)
                _expandTimer.Stop();

            if (!item.IsExpanded) {
                if (_expandTickHandler != null) _expandTimer.Tick -= _expandTickHandler;
                _expandTickHandler = delegate (object s, EventArgs args) { item.IsExpanded = true; _expandTimer.Stop(); };
                _expandTimer.Tick += _expandTickHandler;

                _expandTimer.Start();
            }
            e.Handled = true;
        }

        /// <summary>
        /// Removes the current mark from the adorner layer of the row under the pointer.
        /// </summary>
        private void TreeViewItem_DragLeave(object sender, DragEventArgs e) {
            Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations> landingInfo = GetDropStoryboardLocation(e);
            if (landingInfo == null) return;

            TreeViewItem item = _tvw.ContainerFromItem(landingInfo.Item1);
            AdornerLayer layer = AdornerLayer.GetAdornerLayer(item);
            if (_adorner != null) layer.Remove(_adorner);
        }

        /// <summary>
        /// The effect defaults to None. Only when the row has a container and this control started
        /// the drag is the target recorded and Move reported; the move itself runs in
        /// TreeView_MouseMove once DoDragDrop returns. The preview is cleared so the next drag
        /// builds a new one.
        /// </summary>
        private void TreeView_Drop(object sender, DragEventArgs e) {

            try {
                e.Effects = DragDropEffects.None;
                e.Handled = true;

                _dragPreview = null;
                Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations> landingInfo = GetDropStoryboardLocation(e);
                if (landingInfo == null) return;

                TreeViewStoryboard target = landingInfo.Item1;
                TreeViewItem item = _tvw.ContainerFromItem(target);
                if (item != null && draggedItem != null) {
                    _target = new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>(target, landingInfo.Item2);
                    e.Effects = DragDropEffects.Move;

                    AdornerLayer layer = AdornerLayer.GetAdornerLayer(item);
                    if (_adorner != null)
                        layer.Remove(_adorner);

                    if (_expandTimer.IsEnabled)
                        _expandTimer.Stop();
                }
            }
            catch (Exception ex) {
                Console.WriteLine(ex.Message);
            }

        }

        /// <summary>
        /// Renders the preview into a cursor on each feedback call, with the hot spot at its
        /// top-left corner, and turns the default cursors off.
        /// </summary>
        private void tvw_GiveFeedback(object sender, GiveFeedbackEventArgs e) {
            Mouse.SetCursor(ConvertToCursor(_dragPreview, new Point(0, 0)));
            e.UseDefaultCursors = false;
            e.Handled = true;
        }
        /// <summary>
        /// Turns the pointer's row and third into a (node, location) pair. Below an expanded node
        /// with children becomes above its first child; below a node that has a next sibling
        /// becomes above that sibling. Below the last sibling, or below a top-level row, stays
        /// below. Among collapsed siblings [A, B, C], low on A gives (B, above) and low on C gives
        /// (C, below). Other locations give above the row, and any exception gives null.
        /// </summary>
        private Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations> GetDropStoryboardLocation(DragEventArgs e) {
            try {
                TreeViewItem item = this.GetNearestContainer(e.OriginalSource as UIElement);
                TreeViewEx.InsertMarkLocations location = this.GetInsertMarkLocation(item, e);

                if (location == TreeViewEx.InsertMarkLocations.AboveNode) {
                    Console.WriteLine(string.Format("1: {0}", ((TreeViewStoryboard)item.Header).Title));
                    return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>((item.Header as TreeViewStoryboard), TreeViewEx.InsertMarkLocations.AboveNode);
                }
                else if (location == TreeViewEx.InsertMarkLocations.ChildNode)
                    return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>((TreeViewStoryboard)item.Header, TreeViewEx.InsertMarkLocations.ChildNode);
                else if (location == TreeViewEx.InsertMarkLocations.BelowNode) {
                    TreeViewStoryboard target = (TreeViewStoryboard)item.Header;
                    if (target.Children.Count > 0 && item.IsExpanded) {
                        Console.WriteLine(string.Format("2: {0}", target.Children[0].Title));
                        return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>(target.Children[0], TreeViewEx.InsertMarkLocations.AboveNode);
                    }
                    else {
                        // The nearest TreeViewItem ancestor of this row; null for a top-level row,
                        // which is a map root.
                        var visParent = FindVisualParent<TreeViewItem>(item);
                        if (visParent == null) {
                            Console.WriteLine(string.Format("3: {0}", ((TreeViewStoryboard)item.Header).Title));
                            return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>((item.Header as TreeViewStoryboard), TreeViewEx.InsertMarkLocations.BelowNode);
                        }

                        // The row's index among its parent's items is found by comparing
                        // containers.
                        foreach (TreeViewStoryboard dr in visParent.Items) {
                            if (_tvw.ContainerFromItem(dr) == item) {
                                int index = visParent.Items.IndexOf(dr);
                                if (visParent.Items.Count <= index + 1) {
                                    Console.WriteLine(string.Format("4: {0}", ((TreeViewStoryboard)visParent.Items[index]).Title));
                                    return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>((TreeViewStoryboard)visParent.Items[index],
                                                                                TreeViewEx.InsertMarkLocations.BelowNode);
                                }
                                else {
                                    Console.WriteLine(string.Format("5: {0}", ((TreeViewStoryboard)visParent.Items[index + 1]).Title));
                                    return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>((TreeViewStoryboard)visParent.Items[index + 1],
                                                                             TreeViewEx.InsertMarkLocations.AboveNode);
                                }
                            }
                        }
                    }
                }

                return new Tuple<TreeViewStoryboard, TreeViewEx.InsertMarkLocations>(item.Header as TreeViewStoryboard, TreeViewEx.InsertMarkLocations.AboveNode);
            }
            catch {
            }
            return null;
        }

        /// <summary>
        /// Checks CanDrop, a no-effect drop and read-only first, then takes the source out of its
        /// parent and inserts it. A root target or a ChildNode location makes it the target's first
        /// child; AboveNode puts it before the target. Then it fades the row in over half a second,
        /// sets the new parent and lets the tree run its after-move steps.
        /// </summary>
        private bool MoveStoryboard(TreeViewStoryboard sourceItem, TreeViewStoryboard targetItem,
                                    TreeViewEx.InsertMarkLocations insertLocation) {

            if (!CanDrop(sourceItem, targetItem))
                return false;

            if (DropHasNoEffect(sourceItem, targetItem, insertLocation))
                return false;

            if (ReadOnly)
                return false;

            if (HasMultipleSelection)
                return LessonMapBatchOperations.CanDrop(
                    SelectedStoryboards,
                    targetItem,
                    TreeViewEx.InsertMarkLocations.ChildNode);

            if (sourceItem == null || targetItem == null)
                return false;

            TreeViewStoryboard sourceParent = sourceItem.Parent;
            TreeViewStoryboard targetParent = targetItem.Parent;

            _tvw.CaptureExpansionState();

            // Recorded before removal so the catch block can put the node back at the same place.
            int originalIndex = sourceParent.Children.IndexOf(sourceItem);

            if (sourceParent.Children.Contains(sourceItem))
                sourceParent.Children.Remove(sourceItem);

            try {
                if (targetParent == null) {
                    targetItem.Children.Insert(0, sourceItem);
                    targetParent = targetItem;
                }
                else if (insertLocation == TreeViewEx.InsertMarkLocations.ChildNode) {
                    targetItem.Children.Insert(0, sourceItem);
                    targetParent = targetItem;
                }
                else if (insertLocation == TreeViewEx.InsertMarkLocations.AboveNode) {
                    // The target's index is read after the source was removed, so a shift in
                    // shared siblings is already counted: in [A, B, C], A dropped above C leaves
                    // [B, C], C is at 1, and the result is [B, A, C].
                    targetParent.Children.Insert(targetParent.Children.IndexOf(targetItem), sourceItem);
                }
                else if (insertLocation == TreeViewEx.InsertMarkLocations.BelowNode) {
                    if (targetParent.Children.Count < targetParent.Children.IndexOf(targetItem) + 1)
                        targetParent.Children.Insert(targetParent.Children.IndexOf(targetItem), sourceItem);
                    else
                        targetParent.Children.Add(sourceItem);
                }

                TreeViewItem item = _tvw.ContainerFromItem(sourceItem);
                DoubleAnimation anim = new DoubleAnimation(
                    fromValue: 0,
                    toValue: 1,
                    duration: TimeSpan.FromSeconds(0.5));

                if (item != null) item.BeginAnimation(OpacityProperty, anim);

                // Set after insertion; for a root or child drop, targetParent was changed to the
                // target itself.
                sourceItem.Parent = targetParent;

                _tvw.AfterMoveActions(sourceItem.PrevItem);
            }
            catch (Exception ex) {
                Console.WriteLine("Move Failed: " + ex.Message);
                sourceParent.Children.Insert(originalIndex, sourceItem);
                return false;
            }

            NotifyPropertyChanged("LessonMaps");
            return true;
        }

        /// <summary>
        /// Read-only refuses every drop, and a multi-selection uses the batch rule with a child
        /// location. A map root cannot be dragged. The target's ancestors are walked, and meeting
        /// the source refuses the drop: for A &gt; B &gt; C, dragging A onto C meets A and fails. A
        /// target equal to the source passes here; DropHasNoEffect catches it.
        /// </summary>
        bool CanDrop(TreeViewStoryboard sourceItem, TreeViewStoryboard targetItem) {

            if (ReadOnly) return false;
            if (HasMultipleSelection) return LessonMapBatchOperations.CanDrop(SelectedStoryboards, targetItem,
                                                                             TreeViewEx.InsertMarkLocations.ChildNode);

            if (sourceItem == null) return false;
            if (targetItem == null) return false;

            if (sourceItem.Parent == null) return false;

            if (targetItem.Parent != null) {
                var tp = targetItem.Parent;

                while (tp != null) {
                    if (tp == sourceItem) return false;
                    tp = tp.Parent; 
                }
            }

            return true;
        }


        /// <summary>
        /// True when the drop leaves the order as it is: the same node, the source already first
        /// child for a ChildNode drop, or the source already the target's PrevItem for above or
        /// NextItem for below. Dropping A above B with A's NextItem being B counts as no effect.
        /// </summary>
        protected bool DropHasNoEffect(TreeViewStoryboard sourceItem, TreeViewStoryboard targetItem,
                                      TreeViewEx.InsertMarkLocations dropLocation) {
            if (sourceItem == null || targetItem == null || sourceItem == targetItem)
                return true;

            if (dropLocation == TreeViewEx.InsertMarkLocations.ChildNode && targetItem.Children.Count > 0) {
                if (sourceItem == targetItem.Children[0])
                    return true;
            }

            if (targetItem.PrevItem != null) {
                if (sourceItem == targetItem.PrevItem && dropLocation == TreeViewEx.InsertMarkLocations.AboveNode)
                    return true;
            }

            if (targetItem.NextItem != null) {
                if (sourceItem == targetItem.NextItem && dropLocation == TreeViewEx.InsertMarkLocations.BelowNode)
                    return true;
            }

            return false;
        }


        /// <summary>
        /// Finds the row's ContentPresenter: if the source's parent is a Grid, the last
        /// ContentPresenter among its children is taken. A map root always gives below. Otherwise
        /// the row height splits into thirds: at 30 pixels, Y under 10 is above, under 20 is child,
        /// and anything else is below.
        /// </summary>
        TreeViewEx.InsertMarkLocations GetInsertMarkLocation(TreeViewItem item, DragEventArgs e) {

            object visual = e.Source;
            while (visual != null && !(visual is ContentPresenter)) {
                if (((FrameworkElement)visual).Parent is Grid) {
                    Grid grd = ((FrameworkElement)visual).Parent as Grid;
                    foreach (object o in grd.Children) {
                        if (o is ContentPresenter) {
                            visual = o;
                        }
                    }
                    if (!(visual is ContentPresenter)) {
                        visual = null;
                    }
                }
                else
                    visual = null;
            }
            ContentPresenter targetContent = visual as ContentPresenter;

            if (targetContent == null) return TreeViewEx.InsertMarkLocations.Invalid;

            if (targetContent.DataContext is TreeViewStoryboard && ((TreeViewStoryboard)targetContent.DataContext).Parent == null)
                return TreeViewEx.InsertMarkLocations.BelowNode;

            double pointerPosition = e.GetPosition(targetContent).Y;
            double topRange = targetContent.DesiredSize.Height / 3;
            double bottomRange = (targetContent.DesiredSize.Height * 2) / 3;

            if (pointerPosition < topRange)
                return TreeViewEx.InsertMarkLocations.AboveNode;
            else if (pointerPosition < bottomRange)
                return TreeViewEx.InsertMarkLocations.ChildNode;
            else
                return TreeViewEx.InsertMarkLocations.BelowNode;

        }

        /// <summary>
        /// Gives the element itself if it is a TreeViewItem, else the nearest TreeViewItem
        /// ancestor. The walk ends with null when a parent is not a UIElement.
        /// </summary>
        TreeViewItem GetNearestContainer(UIElement element) {
            TreeViewItem container = element as TreeViewItem;

            while ((null == container) && (null != element)) {
                element = VisualTreeHelper.GetParent(element) as UIElement;
                container = element as TreeViewItem;
            }

            return container;
        }

        /// <summary>
        /// Starts at the parent, so the child itself is never returned.
        /// </summary>
        private static TObject FindVisualParent<TObject>(UIElement child) where TObject : UIElement {
            if (child == null) return null;

            UIElement parent = VisualTreeHelper.GetParent(child) as UIElement;

            while (parent != null) {
                TObject found = parent as TObject;
                if (found != null)
                    return found;
                else
                    parent = VisualTreeHelper.GetParent(parent) as UIElement;
            }

            return null;
        }

        private Cursor ConvertToCursor(UIElement control, Point hotSpot) {
            // Measures with unlimited space to get the natural size, arranges and renders it at 96
            // DPI, and encodes it as PNG. The PNG is then wrapped in a single-image cursor file in
            // memory, with width, height and hot spot stored as single bytes.
            var stream = new MemoryStream();
            control.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            var desiredSize = control.DesiredSize;
            var renderBounds = new Rect(0, 0, desiredSize.Width, desiredSize.Height);
            var bitmap = new RenderTargetBitmap((int)desiredSize.Width, (int)desiredSize.Height, 96, 96, PixelFormats.Pbgra32);
            control.Arrange(renderBounds);
            bitmap.Render(control);

            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            encoder.Save(stream);

            var output = new MemoryStream();

            // ICONDIR
            output.Write(new byte[2], 0, 2);        // Reserved; must be 0
            output.Write(new byte[] { 2, 0 }, 0, 2);  // ResourceType; must be 2
            output.Write(new byte[] { 1, 0 }, 0, 2);   // Number of icons

            // ICONDIRENTRY
            output.Write(new[] { (byte)desiredSize.Width }, 0, 1);          // Width
            output.Write(new[] { (byte)desiredSize.Height }, 0, 1);         // Height
            output.Write(new byte[1], 0, 1);        // Number of colors 
            output.Write(new byte[1], 0, 1);        // Reserved; must be 0

            // Cursor specific: Hotspot
            output.Write(new[] { (byte)hotSpot.X, (byte)0 }, 0, 2); // HotSpot X coordinate
            output.Write(new[] { (byte)hotSpot.Y, (byte)0 }, 0, 2); // HotSpot Y coordinate

            // Image data independent
            output.Write(new[] { (byte)(stream.Length & 0xFF), (byte)((stream.Length & 0xFF00) >> 8),
                                 (byte)((stream.Length & 0xFF0000) >> 16), (byte)((stream.Length & 0xFF000000) >> 24) }, 0, 4);
            output.Write(new byte[] { 0x16, 0, 0, 0 }, 0, 4);

            // Image data specific
            stream.Seek(0, SeekOrigin.Begin);
            // The PNG stream is rewound before copying, so its bytes follow the header from the
            // start.
            stream.CopyTo(output);

            // Rewound so the Cursor constructor reads the file from its first byte.
            output.Seek(0, SeekOrigin.Begin);
            return new Cursor(output);
        }
        /// <summary>
        /// Checks the direct container first, then each generated child container and its
        /// descendants depth-first. Items with no generated container along the way give null.
        /// </summary>
        TreeViewItem ContainerFromItem(ItemContainerGenerator containerGenerator, object item) {
            var container = containerGenerator.ContainerFromItem(item) as TreeViewItem;
            if (container != null)
                return container;
            foreach (var childItem in containerGenerator.Items) {
                var childContainer = containerGenerator.ContainerFromItem(childItem) as TreeViewItem;
                if (childContainer != null) {
                    container = childContainer.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
                    if (container != null)
                        return container;
                    container = ContainerFromItem(childContainer.ItemContainerGenerator, item);
                    if (container != null)
                        return container;
                }
            }
            return null;
        }
        #endregion


        void Button_Click(object sender, RoutedEventArgs e) {
            // Passes true to the tree's DeleteNode; no MapChanged or SelectionChanged is raised
            // here.
            _tvw.DeleteNode(true);
        }

        /// <summary>
        /// Raises the clipboard change, then enables each menu item only with a single selected
        /// storyboard. An item whose header text is "Paste" also needs parseable clipboard content;
        /// with a multi-selection every item is disabled.
        /// </summary>
        void cm_Opened(object sender, RoutedEventArgs e) {
            NotifyPropertyChanged("HasClipboardStoryboard");

            foreach (MenuItem item in cm.Items.OfType<MenuItem>()) {
                item.SetCurrentValue(IsEnabledProperty,
                    !HasMultipleSelection && SelectedStoryboard != null
                    && (item.Header?.ToString() != "Paste" || HasClipboardStoryboard));
            }

        }

        #region Context Menu Options

        /// <summary>
        /// Builds a "Clipboard Lesson" holding one map. A storyboard row copies from each map that
        /// contains it, cut at "_current", or at "_lastDescendant" when the sender is named
        /// "_copyChildrenMenuItem". If several maps contain it, the last match is kept. A map root
        /// copies its whole map only with children. Any exception is ignored.
        /// </summary>
        void OnContextMenuCopyStoryboardClick(object sender, RoutedEventArgs e) {
            try {
                TreeViewStoryboard node = (TreeViewStoryboard)_tvw.SelectedValue;
                Storyboard sb = Lesson.Storyboards[node.SBID];
                Lesson newLesson = new Lesson("Clipboard Lesson");

                bool copyChildren = (((sender as MenuItem).Name == "_copyChildrenMenuItem"));

                if (sb != null) {
                    // Create new clipboard lesson with single map - keep clipboard small!
                    foreach (LessonMap map in Lesson.Maps) {
                        if (map.Contains(node.SBID)) {
                            string location = copyChildren ? "_lastDescendant" : "_current";
                            LessonMap newMap = map.GetMapFromLocation(new LocationData(node.SBID, location, ""), sb);
                            StoryboardCollection newSBs = newMap.ToCollection(Lesson.Storyboards);
                            newLesson.Maps.DefaultMap = newMap;
                            newLesson.Storyboards = newSBs;
                        }
                    }

                }
                else if (node.SBType == "_root" && node.Children.Count > 0) {
                    if (copyChildren) {
                        string id = node.Children[0].SBID;
                        sb = Lesson.Storyboards[id];
                        foreach (LessonMap map in Lesson.Maps) {
                            if (map.Contains(id)) {
                                StoryboardCollection newSBs = map.ToCollection(Lesson.Storyboards);
                                newLesson.Maps.DefaultMap = map;
                                newLesson.Storyboards = newSBs;
                            }
                        }
                    }
                }

                // The lesson is duplicated, formatted as XML without flags and placed on the
                // clipboard as text.
                System.Xml.XmlDocument doc = cytaRio.XmlFormatter.GetFormattedXml(newLesson.Duplicate(), XMLOutputFlags.None);
                if (doc != null) {
                    Clipboard.SetDataObject(doc.OuterXml);
                }
            }
            catch { }
        }

        /// <summary>
        /// Parses the clipboard lesson, adds its storyboards to Storyboards and builds its default
        /// map under a temporary container. Only the map's first top-level entry, with its subtree,
        /// is inserted: above or below the selected node, or as its first child, by menu item name.
        /// Then MapChanged and StoryboardMoveComplete are raised and the new row fades in.
        /// </summary>
        void OnContextMenuPasteStoryboardClick(object sender, RoutedEventArgs e) {
            MenuItem menu = (sender as MenuItem);
            MenuItem item = (MenuItem)e.OriginalSource;
            TreeViewStoryboard node = (TreeViewStoryboard)_tvw.SelectedValue;
            IDataObject iData = Clipboard.GetDataObject();


            if (iData.GetDataPresent(DataFormats.Text)) {
                try {
                    // Grab lesson from clipboard
                    // Should only contain 1 map
                    Lesson lesson = Lesson.FromXml((string)iData.GetData(DataFormats.Text));
                    if (lesson == null) return;

                    // Need to change sbids in map and change sbids in storyboard list
                    lesson = lesson.Duplicate();

                    LessonMap map = lesson.Maps.DefaultMap;

                    foreach (Storyboard sb in lesson.Storyboards.ToList()) {
                        Storyboards.Add(sb);
                    }

                    if (map.FirstStoryboard(Storyboards) == null) return;

                    TreeViewStoryboard newParent = new TreeViewStoryboard("copyContainer", "copyContainer", "container", "container", null, null);
                    TreeViewStoryboard oldParent = node.Parent;

                    CreateChildNodesFromMap(newParent, map);
                    // Its Parent still points at the temporary container until a case below
                    // assigns the real one.
                    newParent = newParent.Children[0];

                    switch (menu.Name) {
                        case "_pasteAboveMenuItem":
                            {
                                newParent.Parent = oldParent;
                                oldParent.Children.Insert(oldParent.Children.IndexOf(node), newParent);
                                break;
                            }
                        case "_pasteBelowMenuItem":
                            {
                                newParent.Parent = oldParent;
                                if (oldParent.Children.Count == oldParent.Children.IndexOf(node) + 1) {
                                    oldParent.Children.Add(newParent);
                                }
                                else {
                                    oldParent.Children.Insert(oldParent.Children.IndexOf(node) + 1, newParent);
                                }
                                break;
                            }
                        case "_pasteAsChildMenuItem":
                            {
                                newParent.Parent = node;
                                // The row is expanded first so the pasted child is visible.
                                _tvw.ContainerFromItem(node).IsExpanded = true;
                                node.Children.Insert(0, newParent);
                                break;
                            }
                    }

                    LessonMapCollection oldMap = Lesson.Maps.Clone() as LessonMapCollection;

                    if (MapChanged != null)
                        MapChanged(this, new MapChangedEventArgs(ChangeTypes.Add, SupportMethods.GetPasteDescription()));

                    LessonMapCollection newMap = Lesson.Maps.Clone() as LessonMapCollection;

                    if (StoryboardMoveComplete != null)
                        StoryboardMoveComplete(this, new LessonMapChangedEventArgs(newMap, oldMap,
                                               Lesson.Storyboards.Clone() as StoryboardCollection, Lesson.Storyboards[_tvw.SelectedStoryboard.SBID],
                                               Impression.Components.DataChangeTypes.PropertyChanged));

                    TreeViewItem addedItem = _tvw.ContainerFromItem(newParent);
                    DoubleAnimation anim = new DoubleAnimation(
                        fromValue: 0,
                        toValue: 1,
                        duration: TimeSpan.FromSeconds(0.5));
                    if (addedItem != null) addedItem.BeginAnimation(OpacityProperty, anim);

                }
                catch (Exception ex) {
                    Xceed.Wpf.Toolkit.MessageBox.Show("Could not paste item.\n\nError: " + ex.Message, "Lesson Tree Error", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }

        }
        /// <summary>
        /// Like a copy with children, but formatted with the export flag and saved to a file the
        /// user picks in a Windows Forms dialog.
        /// </summary>
        void OnContextMenuExportClick(object sender, RoutedEventArgs e) {
            try {
                TreeViewStoryboard node = (TreeViewStoryboard)_tvw.SelectedValue;
                Storyboard sb = Lesson.Storyboards[node.SBID];
                Lesson newLesson = new Lesson("Clipboard Lesson");

                if (sb != null) {
                    // Create new lesson with single map
                    foreach (LessonMap map in Lesson.Maps) {
                        if (map.Contains(node.SBID)) {
                            LessonMap newMap = map.GetMapFromLocation(new LocationData(node.SBID, "_lastDescendant", ""), sb);
                            StoryboardCollection newSBs = newMap.ToCollection(Lesson.Storyboards);
                            newLesson.Maps.DefaultMap = newMap;
                            newLesson.Storyboards = newSBs;
                        }
                    }

                }

                System.Xml.XmlDocument doc = cytaRio.XmlFormatter.GetFormattedXml(newLesson.Duplicate(), XMLOutputFlags.Export);
                if (doc != null) {
                    Forms.SaveFileDialog sfd = new Forms.SaveFileDialog() { Filter = "xml files|*.xml", CheckFileExists = false };
                    if (sfd.ShowDialog() == Forms.DialogResult.OK) {

                        using (FileStream fs = File.Create(sfd.FileName)) {
                            try {
                                doc.Save(fs);
                            }
                            catch (Exception ex) {
                                _ = MessageBox.Show($"File export Failed.\n\nError: {ex.Message}", "Export Error", MessageBoxButton.OK, MessageBoxImage.Hand);
                            }
                            finally { _ = MessageBox.Show($"Storyboard exported to: {sfd.FileName}", "Export Success", MessageBoxButton.OK, MessageBoxImage.Asterisk); }
                        }

                    }
                }
            }
            catch (Exception ex) {
                _ = MessageBox.Show(ex.Message);
            }
        }
        #endregion


        /// <summary>
        /// Finds the row under the right press and selects it while _selectionGesture is set, so
        /// the tree's selection handler ignores the change. A row outside the multi-selection
        /// replaces it; a row inside keeps it. The event is marked handled.
        /// </summary>
        void OnPreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e) {
            try {
                TreeViewItem TreeViewItem = (TreeViewItem)LessonMapEditor.SearchTreeView<TreeViewItem>(e.OriginalSource as DependencyObject);
                if (TreeViewItem != null) {
                    var sb = TreeViewItem.Header as TreeViewStoryboard;
                    _selectionGesture = true;
                    try {
                        // The context menu acts on the item the user right-clicked: select that row
                        // on the right button, like a left click does.
                        TreeViewItem.IsSelected = true;

                        // Right-clicking a row outside the current multi-selection selects only it -
                        // familiar Explorer-style behaviour. On a row that is part of the selection
                        // the selection is kept, so the context menu can act on the multi-selection.
                        if (!_mapSelection.Contains(sb))
                            SelectSingle(sb, true);
                    }
                    finally { _selectionGesture = false; }

                    e.Handled = true;
                }
            }
            catch {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Walks visual parents until one has exactly type t; a derived type does not match. Gives
        /// null when none is found and rethrows any exception wrapped with its full text.
        /// </summary>
        private static DependencyObject SearchTreeView<t>(DependencyObject source) {
            try {
                while (source != null && source.GetType() != typeof(t)) {
                    source = VisualTreeHelper.GetParent(source);
                }
                return source;
            }
            catch (Exception ex) {
                throw new Exception(ex.ToString());
            }
        }

        private void _tvw_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e) {
            // Our selection gestures already applied this step's selection explicitly, so treating
            // it as an ordinary selection change would collapse the multi-selection again.
            if (this._suppressSelectionChanged || this._selectionGesture)
                return;

            // A change that did not come from a gesture replaces the multi-selection with the new
            // node, without scheduling a notification.
            this.SelectSingle(e.NewValue as TreeViewStoryboard, false);

            string selectedStoryboardID = (e.NewValue as TreeViewStoryboard)?.SBID;

            // The check runs at Background priority and raises SelectionChanged only if
            // suppression is off by then and SelectedItem still gives this ID. Quick key presses
            // from A to B find SelectedItem at "B" when A's check runs, so only B is reported.
            this.Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background,
                                        (LessonMapEditor.NoArgDelegate)(() => {
                                            if (this._suppressSelectionChanged)
                                                return;

                                            if (!string.IsNullOrEmpty(selectedStoryboardID) && this.SelectedItem != selectedStoryboardID)
                                                return;

                                            SelectionChanged?.Invoke(this, new System.EventArgs());
                                        }));
        }

        private void _tvw_SourceUpdated(object sender, DataTransferEventArgs e) {
        }

        private void _tvw_LostFocus(object sender, RoutedEventArgs e) {
            // Losing focus drops the recorded press, so no drag can start from it.
            _lastMouseDown = new System.Windows.Point(int.MinValue, int.MinValue);
        }

        private delegate void NoArgDelegate();

        #region Multi-select

        /// <summary>
        /// Nodes currently in the map's multi-selection.
        /// </summary>
        readonly HashSet<TreeViewStoryboard> _mapSelection = new HashSet<TreeViewStoryboard>();

        /// <summary>
        /// The selected non-root nodes, in map order.
        /// </summary>
        public IList<TreeViewStoryboard> SelectedStoryboards {
            // All maps are walked in display order, collapsed rows included, and selected non-root
            // nodes are kept. The list follows map order, not click order, and a new list is built
            // on each read.
            get { return FlattenMap(false).Where(n => n.Parent != null && _mapSelection.Contains(n)).ToList(); }
        }

        public bool HasMultipleSelection {
            // Only non-root members count: {root, A} gives 1 and false, while {A, B} gives true.
            get { return _mapSelection.Count(n => n.Parent != null) > 1; }
        }

        /// <summary>
        /// Raised after a bulk move or delete of the selected storyboards.
        /// </summary>
        public event LessonMapChangedEventHandler BatchMapChanged;

        /// <summary>
        /// Nodes of all maps in display order; with visibleOnly, nodes inside a collapsed subtree
        /// are skipped.
        /// </summary>
        IEnumerable<TreeViewStoryboard> FlattenMap(bool visibleOnly) {
            // Pre-order walk over every root in LessonMaps.
            foreach (TreeViewStoryboard root in LessonMaps)
                foreach (TreeViewStoryboard node in FlattenNode(root, visibleOnly))
                    yield return node;
        }

        static IEnumerable<TreeViewStoryboard> FlattenNode(TreeViewStoryboard node, bool visibleOnly) {
            // Each node comes before its children; with visibleOnly, a collapsed node is still
            // yielded but its subtree is not.
            yield return node;

            if (visibleOnly && !node.IsExpanded)
                yield break;

            foreach (TreeViewStoryboard child in node.Children)
                foreach (TreeViewStoryboard n in FlattenNode(child, visibleOnly))
                    yield return n;
        }

        /// <summary>
        /// Many requests before the posted callback runs give a single SelectionChanged. The flag
        /// is cleared when the callback runs, and the event is skipped if suppression is on at that
        /// moment.
        /// </summary>
        void ScheduleSelectionNotification() {
            if (_selectionNotificationPending)
                return;

            _selectionNotificationPending = true;
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Background, new Action(() => {
                _selectionNotificationPending = false;
                if (!_suppressSelectionChanged)
                    SelectionChanged?.Invoke(this, System.EventArgs.Empty);
            }));
        }

        /// <summary>
        /// Replaces the multi-selection and keeps each node's IsMapSelected flag in step; only the
        /// nodes whose membership changes are touched.
        /// </summary>
        private void SetMapSelection(IEnumerable<TreeViewStoryboard> nodes, bool notify = true) {
            // The new set is built first, so both loops compare against the old membership.
            // Duplicate input nodes collapse into one entry. The two property changes are raised
            // on every call, whether or not membership changed.
            HashSet<TreeViewStoryboard> next = new HashSet<TreeViewStoryboard>(nodes);

            // Leaving.
            foreach (TreeViewStoryboard node in _mapSelection.Where(n => !next.Contains(n)))
                node.IsMapSelected = false;

            // Joining.
            foreach (TreeViewStoryboard node in next.Where(n => !_mapSelection.Contains(n)))
                node.IsMapSelected = true;

            _mapSelection.Clear();
            _mapSelection.UnionWith(next);

            NotifyPropertyChanged("HasMultipleSelection");
            NotifyPropertyChanged("SelectedStoryboards");

            if (notify)
                ScheduleSelectionNotification();
        }

        /// <summary>
        /// Replaces the whole selection with the one node (or none) and makes it the range anchor.
        /// </summary>
        private void SelectSingle(TreeViewStoryboard node, bool notify = true) {
            // The anchor is set even when the node is null, which clears it.
            _selectionAnchor = node;
            SetMapSelection(node == null ? new TreeViewStoryboard[0] : new[] { node }, notify);
        }

        /// <summary>
        /// Selection gestures on the map:
        ///
        ///   plain click   selects the node - a press on a node already in a multi-selection is
        ///                 deferred to the mouse-up, so starting a drag doesn't collapse the selection
        ///   ctrl-click    toggles the node in the multi-selection
        ///   shift-click   selects the range between the anchor and the node (visible rows only)
        ///
        /// Presses on the expand/collapse toggle are not selection gestures.
        /// </summary>
        private void HandleMapMouseDown(object sender, MouseButtonEventArgs e) {
            TreeViewItem item = LessonMapEditor.SearchTreeView<TreeViewItem>(e.OriginalSource as DependencyObject) as TreeViewItem;
            // Acts only when the sender is the very row under the pointer; an enclosing row's
            // handler finds another item and leaves the press to the inner row.
            if (item == null || item != sender)
                return; // A nested item inside this node's subtree handles itself.

            if (LessonMapEditor.SearchTreeView<ToggleButton>(e.OriginalSource as DependencyObject) != null)
                return; // The expand/collapse toggle - not a selection gesture.

            TreeViewStoryboard node = item.Header as TreeViewStoryboard;
            if (node == null) return;

            // Any new press cancels a single-select still deferred from an earlier press.
            this._pendingSingleClick = null;

            ModifierKeys mods = Keyboard.Modifiers;
            bool control = (mods & ModifierKeys.Control) != 0;
            bool shift = (mods & ModifierKeys.Shift) != 0;

            ApplyMapSelectionGesture(item, node, control, shift);
            e.Handled = true;
        }

        /// <summary>
        /// Selects the row, extends or toggles the multi-selection and keeps the tree control's
        /// SelectedStoryboard in step.
        /// </summary>
        private void ApplyMapSelectionGesture(TreeViewItem item, TreeViewStoryboard node,
                                              bool control, bool shift) {
            // A map root is always selected alone, whatever keys are held. Shift selects a range
            // of visible non-root rows, added to the selection when Ctrl is also held; Ctrl alone
            // toggles the node. A plain press on a member of a multi-selection is deferred, and
            // any other press selects the node alone.
            _selectionGesture = true;
            try {
                if (node.Parent == null) {
                    item.IsSelected = true;
                    SelectSingle(node);
                }
                else if (shift) {
                    // Only visible, non-root rows take part, so collapsed subtrees and map roots
                    // stay out of the range.
                    List<TreeViewStoryboard> visible = FlattenMap(true).Where(n => n.Parent != null).ToList();
                    int anchor = visible.IndexOf(_selectionAnchor);
                    int end = visible.IndexOf(node);
                    // With no usable anchor (null, hidden or a root), the clicked node becomes the
                    // anchor and the range holds only that node.
                    if (anchor < 0) { anchor = end; _selectionAnchor = node; }

                    // With visible [A, B, C, D, E], anchor B and a shift-click on E, anchor is 1
                    // and end is 4, so Skip(1).Take(4) gives B to E.
                    IEnumerable<TreeViewStoryboard> range = visible.Skip(Math.Min(anchor, end)).Take(Math.Abs(anchor - end) + 1);
                    item.IsSelected = true;
                    SetMapSelection(control ? _mapSelection.Where(n => n.Parent != null).Concat(range).ToList()
                                            : range.ToList());

                    if (_selectionAnchor == null) _selectionAnchor = node;
                }
                else if (control) {
                    item.IsSelected = true;

                    // Toggle, preserving the existing multi-selection. The anchor moves to the
                    // node even on a removal (standard Explorer behaviour), so a following
                    // shift-click ranges from what was just clicked.
                    List<TreeViewStoryboard> toggled = SelectedStoryboards.ToList();
                    // Remove gives false when the node is absent, and the node is then added.
                    if (!toggled.Remove(node)) toggled.Add(node);

                    _selectionAnchor = node;
                    SetMapSelection(toggled);
                }
                else if (_mapSelection.Contains(node) && HasMultipleSelection) {
                    // Part of a multi-selection: collapse to this node only on mouse-up, so the
                    // press can still start a drag of the whole selection.
                    item.IsSelected = true;
                    this._pendingSingleClick = node;
                }
                else {
                    item.IsSelected = true;
                    SelectSingle(node);
                }

                // The clicked row gets focus.
                item.Focus();

                IList<TreeViewStoryboard> currentSelection = SelectedStoryboards;
                // The clicked row is selected in the tree in every branch. When exactly one node
                // remains selected and it is not the tree's node, the tree is moved to it and a
                // notification scheduled: Ctrl-clicking B out of {A, B} leaves {A}, so the tree
                // moves to A.
                if (currentSelection.Count == 1 && _tvw.SelectedStoryboard != currentSelection[0]) {
                    // Keep the tree control's own selection on the single selected node.
                    SelectStoryboardNode(currentSelection[0]);
                    ScheduleSelectionNotification();
                }
            }
            finally { _selectionGesture = false; }
        }

        /// <summary>
        /// Mouse-up of a map press: completes a single-select that was deferred from the press.
        /// </summary>
        private void HandleMapMouseUp() {
            // TreeView_MouseMove clears the deferred node once a drag starts, so a drag keeps the
            // multi-selection and a plain click collapses it here.
            if (this._pendingSingleClick != null)
                this.SelectSingle(this._pendingSingleClick);

            this._pendingSingleClick = null;
        }

        /// <summary>
        /// Node whose single-select was deferred to the mouse-up because it was pressed inside
        /// a multi-selection.
        /// </summary>
        TreeViewStoryboard _pendingSingleClick;

        /// <summary>
        /// Anchor for shift-click range selection.
        /// </summary>
        TreeViewStoryboard _selectionAnchor;

        /// <summary>
        /// Guards SelectedItemChanged -> notify round-trip when a gesture has already applied its
        /// own selection.
        /// </summary>
        bool _selectionGesture;
        /// <summary>
        /// True from scheduling until the posted callback has run; it lets
        /// ScheduleSelectionNotification merge requests.
        /// </summary>
        bool _selectionNotificationPending;

        /// <summary>
        /// Raises the change events after a bulk move or delete.
        /// </summary>
        void CompleteBatch(LessonMapCollection before, Impression.Components.DataChangeTypes type, string description) {
            // Refreshes root counts. MapChanged reports a delete for ItemDeleted and a move for
            // any other type. BatchMapChanged carries a clone of the current maps, the snapshot
            // taken before the change, cloned storyboards and no single storyboard.
            // SelectionChanged is then raised at once.
            UpdateMapCounts();

            MapChanged?.Invoke(this, new MapChangedEventArgs(type == Impression.Components.DataChangeTypes.ItemDeleted
                ? ChangeTypes.Delete : ChangeTypes.Move, "Bulk storyboard action"));

            BatchMapChanged?.Invoke(this, new LessonMapChangedEventArgs((LessonMapCollection)Lesson.Maps.Clone(), before,
                                                                        (StoryboardCollection)Lesson.Storyboards.Clone(), null, type, description));
            SelectionChanged?.Invoke(this, System.EventArgs.Empty);
        }

        public bool CanMoveSelection(Impression.Editors.MapEditors.MoveTypes type) {
            // Needs an editable lesson that is not read-only, and the batch rules for the
            // selection in map order.
            return !ReadOnly && StateData.LessonIsEditable
                   && LessonMapBatchOperations.CanMove(SelectedStoryboards, type);
        }

        /// <summary>
        /// Maps are snapshotted before the change for the batch event. Suppression is cleared in
        /// the finally block even when the move fails and returns early, and CompleteBatch runs
        /// only on success.
        /// </summary>
        public bool MoveSelection(Impression.Editors.MapEditors.MoveTypes type) {
            if (!CanMoveSelection(type)) return false;

            LessonMapCollection before = (LessonMapCollection)Lesson.Maps.Clone();
            _suppressSelectionChanged = true;

            try {
                if (!LessonMapBatchOperations.Move(SelectedStoryboards, type)) return false;
                this.RestoreSelectionFocus();
            }
            finally {
                _suppressSelectionChanged = false;
            }

            CompleteBatch(before, Impression.Components.DataChangeTypes.SortOrder, "Move selected storyboards");
            return true;
        }

        /// <summary>
        /// Needs an editable lesson, a database and a non-empty selection. Every affected
        /// storyboard is stamped with the current user and an en-US formatted time before the
        /// delete: with includeChildren, each node LessonMapBatchOperations.Roots returns for the
        /// selection together with its subtree, otherwise just the selected nodes.
        /// </summary>
        public bool DeleteSelection(bool includeChildren) {
            IList<TreeViewStoryboard> selection = SelectedStoryboards;
            if (ReadOnly || !StateData.LessonIsEditable || StateData.Database == null || selection.Count == 0) return false;

            LessonMapCollection before = (LessonMapCollection)Lesson.Maps.Clone();

            // Record who deleted each storyboard and when, before the map is changed.
            foreach (TreeViewStoryboard node in (includeChildren
                        ? LessonMapBatchOperations.Roots(selection).SelectMany(n => FlattenNode(n, false)) : selection).ToList()) {
                Storyboard sb = Storyboards[node.SBID];
                if (sb != null) {
                    sb.Properties.SetString("DeletedBy", StateData.Database.CurrentUser);
                    sb.Properties.SetString("DateDeleted", System.DateTime.Now.ToString(System.Globalization.CultureInfo.GetCultureInfo("en-US")));
                }
            }

            _suppressSelectionChanged = true;

            try {
                LessonMapBatchOperations.Delete(selection, includeChildren);
                // The deleted nodes are dropped from the selection silently; CompleteBatch raises
                // SelectionChanged afterwards.
                this.SelectSingle(null, false);
            }
            finally { _suppressSelectionChanged = false; }

            CompleteBatch(before, Impression.Components.DataChangeTypes.ItemDeleted, "Delete selected storyboards");
            return true;
        }

        /// <summary>
        /// Re-selects a node of the selection in the tree control after a batch move or drop.
        /// </summary>
        void RestoreSelectionFocus() {
            // Keeps the tree's current node when it is still selected, otherwise the first
            // selected node in map order.
            IList<TreeViewStoryboard> selection = SelectedStoryboards;
            if (selection.Count > 0)
                SelectStoryboardNode(
                    selection.Contains(_tvw.SelectedStoryboard)
                        ? _tvw.SelectedStoryboard
                        : selection[0]);
        }

        /// <summary>
        /// Checks the batch rule for this target and location, snapshots the maps, then drops the
        /// whole selection with suppression on. After restoring the tree's selection it raises the
        /// batch events as a move.
        /// </summary>
        bool DropSelection(TreeViewStoryboard target, TreeViewEx.InsertMarkLocations location) {
            if (ReadOnly || !StateData.LessonIsEditable || !LessonMapBatchOperations.CanDrop(SelectedStoryboards, target, location))
                return false;

            LessonMapCollection before = (LessonMapCollection)Lesson.Maps.Clone();
            _suppressSelectionChanged = true;

            try {
                LessonMapBatchOperations.Drop(SelectedStoryboards, target, location);
                RestoreSelectionFocus();
            }
            finally { _suppressSelectionChanged = false; }

            CompleteBatch(before, Impression.Components.DataChangeTypes.SortOrder, "Move selected storyboards");
            return true;
        }
        #endregion

    }

}
