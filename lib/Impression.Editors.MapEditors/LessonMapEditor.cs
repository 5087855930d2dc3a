/*
 * Shows every map of a lesson in one check box tree and tracks which storyboards are chosen.
 * LoadMaps turns each lesson map into a MapTree and keeps the storyboards used for labels. Every
 * change follows the same order: the MapTree check marks change first, Rebuild then redraws all
 * nodes from them, and RaiseCount reports the total number of checked items. The _rebuilding flag
 * stops Rebuild's own Checked assignments from coming back through the AfterCheck handler.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Impression.Persistence;

namespace Impression.Editors.MapEditors
{
    /// <summary>
    /// The maps of a lesson as one tree (a root per map, its storyboards below), with check boxes
    /// to choose storyboards map by map. A map's root checks or clears its whole map.
    /// </summary>
    public class LessonMapEditor : UserControl
    {
        private readonly TreeView _tree = new TreeView { Dock = DockStyle.Fill, HideSelection = false };
        private List<MapTree> _maps = new List<MapTree>();
        private StoryboardCollection _storyboards = new StoryboardCollection();
        /// <summary>
        /// True while Rebuild creates nodes, so OnTreeAfterCheck ignores the check events this
        /// causes.
        /// </summary>
        private bool _rebuilding;

        public LessonMapEditor()
        {
            Controls.Add(_tree);
            _tree.AfterCheck += OnTreeAfterCheck;
        }

        public event CheckedLessonMapCountChangedEventHandler CheckedMapCountChanged;

        public LabelStyles LabelStyle { get; set; } = LabelStyles.Title;

        public bool Checkboxes
        {
            get => _tree.CheckBoxes;
            set { _tree.CheckBoxes = value; Rebuild(); }
        }

        public void LoadMaps(LessonMapCollection maps, StoryboardCollection storyboards)
        {
            _storyboards = storyboards ?? new StoryboardCollection();
            // A null collection loads as no maps, and the tree is left empty.
            _maps = (maps ?? new LessonMapCollection()).Select(m => MapTree.FromMap(m)).ToList();
            Rebuild();
            RaiseCount();
        }

        public void CheckAll()
        {
            foreach (var map in _maps)
                map.Check(map.Root, true, true);
            Rebuild();
            RaiseCount();
        }

        /// <summary>Checks exactly the storyboards that the given maps hold, map by map (by name).</summary>
        public void ApplyCheckstate(LessonMapCollection selectedMaps)
        {
            foreach (var map in _maps)
            {
                // Maps are matched by name, ignoring case. A map with no match, or a null
                // collection, has all of its storyboards cleared.
                var selected = selectedMaps?.FirstOrDefault(m => string.Equals(m.Name, map.Name, StringComparison.OrdinalIgnoreCase));
                foreach (var node in map.Items)
                    node.Checked = selected != null && selected.Contains(node.ID);
            }
            Rebuild();
            RaiseCount();
        }

        /// <summary>
        /// One map per lesson map that has checked storyboards, each checked storyboard under its
        /// nearest checked ancestor (or under its unchecked ones too).
        /// </summary>
        public LessonMapCollection GetCheckedMaps(bool includeUncheckedParents)
        {
            var result = new LessonMapCollection();
            // Maps with no checked item are left out, so the result can hold fewer maps than were
            // loaded.
            foreach (var map in _maps.Where(m => m.CheckedCount > 0))
                result.Add(map.ToCheckedMap(new LessonMap(), includeUncheckedParents));
            return result;
        }

        private void RaiseCount()
        {
            // The total is summed over all maps: 2 checked in one map and 3 in another give 5.
            CheckedMapCountChanged?.Invoke(this, new CheckedLessonMapCountChangedEventArgs(_maps.Sum(m => m.CheckedCount)));
        }

        private void OnTreeAfterCheck(object sender, TreeViewEventArgs e)
        {
            // Only a click by the user reaches the model. Changes made in code are ignored here.
            if (_rebuilding || e.Action == TreeViewAction.Unknown) return;
            // A root node's Tag is its MapTree, so a tick there sets the whole map. A storyboard
            // node's owning map is found by searching each map's items.
            if (e.Node.Tag is MapTree map)
                map.Check(map.Root, e.Node.Checked, true);
            else if (e.Node.Tag is MapTreeNode node)
                _maps.First(m => m.Items.Contains(node)).Check(node, e.Node.Checked, true);
            Rebuild();
            RaiseCount();
        }

        private void Rebuild()
        {
            _rebuilding = true;
            _tree.BeginUpdate();
            try
            {
                _tree.Nodes.Clear();
                foreach (var map in _maps)
                {
                    // The root shows as checked only if the map has items and all of them are
                    // checked. For example, 3 of 4 checked leaves it unchecked, and so does an
                    // empty map.
                    var root = new TreeNode(map.Name) { Name = map.Name, Tag = map, Checked = map.Items.Any() && map.Items.All(n => n.Checked) };
                    AddNodes(root, map.Root);
                    _tree.Nodes.Add(root);
                }
                // Every node is expanded again on each rebuild, so collapsed branches do not stay
                // collapsed.
                _tree.ExpandAll();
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
                // A storyboard id missing from the collection is shown as the bare id.
                var sb = _storyboards.Contains(child.ID) ? _storyboards[child.ID] : null;
                var node = new TreeNode(sb == null ? child.ID : MapLabels.Text(sb.Title, sb.Identifier, LabelStyle)) { Name = child.ID, Tag = child, Checked = child.Checked };
                AddNodes(node, child);
                parent.Nodes.Add(node);
            }
        }
    }
}
