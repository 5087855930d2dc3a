using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Impression.Persistence;

namespace Impression.Editors.MapEditors
{
    /// <summary>
    /// The course tree of lessons and groups: loads a course map with its lesson descriptions,
    /// lets the user select, move, add, delete and check items, and gives the map back. The
    /// course title is the root node; node names are lesson ids, image keys "lesson" or "group".
    /// </summary>
    public class CourseMapEditor : UserControl
    {
        private readonly TreeView _tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false };
        private MapTree _map = new MapTree("");
        private LabelStyles _labelStyle = LabelStyles.Title;
        private bool _rebuilding;

        public CourseMapEditor()
        {
            Controls.Add(_tree);
            _tree.AfterSelect += (s, e) => { if (!_rebuilding) SelectionChanged?.Invoke(this, EventArgs.Empty); };
            _tree.AfterCheck += OnTreeAfterCheck;
            _tree.NodeMouseClick += OnTreeNodeMouseClick;
            _tree.DoubleClick += (s, e) => OnDoubleClick(e);
        }

        public event SelectionChangedEventHandler SelectionChanged;
        public event MapChangedEventHandler MapChanged;
        public event LessonDescriptionRequestEventHandler DescriptionRequest;
        public event CheckedCourseMapCountChangedEventHandler CheckedMapCountChanged;

        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public TreeView TreeView => _tree;

        /// <summary>The lesson descriptions the node labels are read from.</summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public LessonDescriptionCollection Descriptions { get; private set; } = new LessonDescriptionCollection();

        public LabelStyles LabelStyle
        {
            get => _labelStyle;
            set { _labelStyle = value; RefreshMap(); }
        }

        public bool Checkboxes
        {
            get => _tree.CheckBoxes;
            set
            {
                // Turning check boxes off drops every check mark.
                if (!value)
                    _map.Check(_map.Root, false, true);
                _tree.CheckBoxes = value;
                Rebuild();
            }
        }

        /// <summary>A click on a node's label toggles its check box as well.</summary>
        public bool ExtendedCheckArea { get; set; }

        /// <summary>No moves, additions or deletions.</summary>
        public bool ReadOnly { get; set; }

        /// <summary>The id of the selected lesson or group; "" for none or the course root.</summary>
        public string SelectedItem
        {
            get => _tree.SelectedNode?.Tag is MapTreeNode n ? n.ID : "";
            set => _tree.SelectedNode = FindNode(_tree.Nodes, value);
        }

        private MapTreeNode SelectedMapNode => _tree.SelectedNode?.Tag as MapTreeNode;

        public void LoadMap(CourseMap map)
        {
            LoadMap(map, Descriptions);
        }

        public void LoadMap(CourseMap map, LessonDescriptionCollection descriptions)
        {
            string selected = SelectedItem;
            var ticked = new HashSet<string>(_map.Items.Where(n => n.Checked).Select(n => n.ID), StringComparer.OrdinalIgnoreCase);
            bool rootTicked = _map.Root.Checked;
            Descriptions = descriptions ?? new LessonDescriptionCollection();
            _map = MapTree.FromMap(map);
            // The root and the items still in the map keep their ticks.
            _map.Root.Checked = rootTicked;
            foreach (var n in _map.Items) n.Checked = ticked.Contains(n.ID);
            Rebuild();
            SelectedItem = selected;
        }

        /// <summary>The map as it stands in the editor.</summary>
        public CourseMap GetMap() => _map.ToMap(new CourseMap());

        /// <summary>The checked items, each under its nearest checked ancestor (or its unchecked ones too).</summary>
        public CourseMap GetCheckedMap(bool includeUncheckedParents) => _map.ToCheckedMap(new CourseMap(), includeUncheckedParents);

        /// <summary>Rewrites the node labels from the descriptions.</summary>
        public void RefreshMap() => Rebuild();

        public bool CanMoveItem(MoveTypes moveType) => !ReadOnly && _map.CanMove(SelectedMapNode, moveType);

        public bool MoveItem(MoveTypes moveType)
        {
            if (!CanMoveItem(moveType)) return false;
            _map.Move(SelectedMapNode, moveType);
            Rebuild();
            MapChanged?.Invoke(this, new MapChangedEventArgs(ChangeTypes.Move, "Move " + moveType));
            SelectionChanged?.Invoke(this, EventArgs.Empty);
            return true;
        }

        public bool CanDeleteItem() => !ReadOnly && SelectedMapNode != null;

        public void DeleteItem(bool includeChildren)
        {
            if (!CanDeleteItem()) return;
            var node = SelectedMapNode;
            var next = node.NextItem ?? node.PrevItem ?? node.Parent;
            _map.Delete(node, includeChildren);
            Rebuild();
            SelectedItem = next?.ID;
            MapChanged?.Invoke(this, new MapChangedEventArgs(ChangeTypes.Delete, "Delete"));
        }

        /// <summary>Adds a lesson or group after the selected item (at the end with none).</summary>
        public void AddItem(string lessonID, bool select) => Add(_map.Add(lessonID, SelectedMapNode), select);

        /// <summary>Adds a lesson or group as the last child of the selected item.</summary>
        public void AddItemAsChild(string lessonID, bool select) => Add(_map.AddChild(SelectedMapNode, lessonID), select);

        private void Add(MapTreeNode node, bool select)
        {
            Rebuild();
            if (select) SelectedItem = node.ID;
            MapChanged?.Invoke(this, new MapChangedEventArgs(ChangeTypes.Add, "Add"));
        }

        public void ExpandAll() => _tree.ExpandAll();

        public void CollapseAll()
        {
            _tree.CollapseAll();
            // The course root stays open so its lessons remain in view.
            if (_tree.Nodes.Count > 0) _tree.Nodes[0].Expand();
        }

        /// <summary>Checks an item and everything under it; notify raises CheckedMapCountChanged.</summary>
        public void CheckItemAndChildren(string lessonID, bool notify)
        {
            var node = _map.Find(lessonID);
            if (node == null) return;
            _map.Check(node, true, true);
            Rebuild();
            if (notify) CheckedMapCountChanged?.Invoke(this, new CheckedCourseMapCountChangedEventArgs(_map.CheckedCount));
        }

        private void OnTreeAfterCheck(object sender, TreeViewEventArgs e)
        {
            // The course root's node stands for the map's root, so its tick goes to everything under it.
            var node = e.Node.Parent == null ? _map.Root : e.Node.Tag as MapTreeNode;
            if (_rebuilding || node == null) return;
            node.Checked = e.Node.Checked;
            if (e.Action == TreeViewAction.Unknown) return;
            // A tick by the user goes to the item's descendants too.
            _map.Check(node, e.Node.Checked, true);
            Rebuild();
            CheckedMapCountChanged?.Invoke(this, new CheckedCourseMapCountChangedEventArgs(_map.CheckedCount));
        }

        private void OnTreeNodeMouseClick(object sender, TreeNodeMouseClickEventArgs e)
        {
            if (Checkboxes && ExtendedCheckArea && e.Button == MouseButtons.Left && _tree.HitTest(e.Location).Location == TreeViewHitTestLocations.Label)
                e.Node.Checked = !e.Node.Checked;
        }


        private LessonDescription Describe(string lessonID)
        {
            var description = Descriptions[lessonID];
            if (description == null && DescriptionRequest != null)
            {
                var e = new LessonDescriptionRequestEventArgs(lessonID);
                DescriptionRequest(this, e);
                description = e.Description;
            }
            return description;
        }

        /// <summary>
        /// Redraws the tree from the map, keeping which nodes were open and which was selected.
        /// </summary>
        private void Rebuild()
        {
            var expanded = new HashSet<string>(AllNodes(_tree.Nodes).Where(n => n.IsExpanded).Select(n => n.Name), StringComparer.OrdinalIgnoreCase);
            var known = new HashSet<string>(AllNodes(_tree.Nodes).Select(n => n.Name), StringComparer.OrdinalIgnoreCase);
            string selected = SelectedItem;
            _rebuilding = true;
            _tree.BeginUpdate();
            try
            {
                _tree.Nodes.Clear();
                var root = new TreeNode(_map.Name) { Name = "", ImageKey = "course", SelectedImageKey = "course", Checked = _map.Root.Checked };
                AddNodes(root, _map.Root);
                _tree.Nodes.Add(root);
                root.Expand();
                foreach (var n in AllNodes(root.Nodes))
                    // Items new to the tree open; the others keep how the user left them.
                    if (!known.Contains(n.Name) || expanded.Contains(n.Name)) n.Expand();
                _tree.SelectedNode = FindNode(_tree.Nodes, selected);
            }
            finally
            {
                _tree.EndUpdate();
                _rebuilding = false;
            }
        }

        private void AddNodes(TreeNode parent, MapTreeNode mapNode)
        {
            foreach (var child in mapNode.Children)
            {
                var description = Describe(child.ID);
                string kind = description != null && description.LessonType == LessonTypes.Group ? "group" : "lesson";
                string label = description == null ? child.ID : MapLabels.Text(description.Title, description.Identifier, _labelStyle);
                var node = new TreeNode(label) { Name = child.ID, Tag = child, ImageKey = kind, SelectedImageKey = kind, Checked = child.Checked };
                AddNodes(node, child);
                parent.Nodes.Add(node);
            }
        }

        private static IEnumerable<TreeNode> AllNodes(TreeNodeCollection nodes)
        {
            foreach (TreeNode n in nodes)
            {
                yield return n;
                foreach (var d in AllNodes(n.Nodes)) yield return d;
            }
        }

        private static TreeNode FindNode(TreeNodeCollection nodes, string id)
        {
            if (string.IsNullOrEmpty(id)) return null;
            return AllNodes(nodes).FirstOrDefault(n => n.Tag is MapTreeNode m && string.Equals(m.ID, id, StringComparison.OrdinalIgnoreCase));
        }
    }
}
