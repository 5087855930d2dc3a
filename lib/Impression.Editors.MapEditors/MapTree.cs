using System;
using System.Collections.Generic;
using System.Linq;
using Impression.Persistence;

namespace Impression.Editors.MapEditors
{
    /// <summary>
    /// One item of a map tree. The root of a tree has no id and no parent.
    /// </summary>
    public class MapTreeNode
    {
        internal MapTreeNode(string id, MapTreeNode parent)
        {
            ID = id;
            Parent = parent;
        }

        public string ID { get; }
        public MapTreeNode Parent { get; internal set; }
        public List<MapTreeNode> Children { get; } = new List<MapTreeNode>();
        public bool Checked { get; set; }

        public MapTreeNode PrevItem => Sibling(-1);
        public MapTreeNode NextItem => Sibling(1);

        private MapTreeNode Sibling(int step)
        {
            if (Parent == null) return null;
            int i = Parent.Children.IndexOf(this) + step;
            return i >= 0 && i < Parent.Children.Count ? Parent.Children[i] : null;
        }

        internal IEnumerable<MapTreeNode> Descendants()
        {
            foreach (var child in Children)
            {
                yield return child;
                foreach (var d in child.Descendants()) yield return d;
            }
        }
    }

    /// <summary>
    /// The editable tree behind a map editor: the items of a course or lesson map, their moves,
    /// additions, deletions and check marks. It reads a data-layer map and writes one back.
    /// </summary>
    public class MapTree
    {
        public MapTree(string name)
        {
            Name = name ?? "";
        }

        public string Name { get; set; }
        public MapTreeNode Root { get; } = new MapTreeNode(null, null);

        /// <summary>Every item, depth first.</summary>
        public IEnumerable<MapTreeNode> Items => Root.Descendants();

        public static MapTree FromMap(ItemMap map)
        {
            var tree = new MapTree(map?.Name);
            if (map != null)
                ReadLevel(map, map.FirstID(), tree.Root);
            return tree;
        }

        private static void ReadLevel(ItemMap map, string id, MapTreeNode parent)
        {
            for (; !string.IsNullOrEmpty(id); id = map.NextSiblingOf(id))
            {
                var node = new MapTreeNode(id, parent);
                parent.Children.Add(node);
                ReadLevel(map, map.FirstChildOf(id), node);
            }
        }

        /// <summary>Writes the items into an empty map and returns it.</summary>
        public T ToMap<T>(T map) where T : ItemMap
        {
            map.Name = Name;
            WriteLevel(map, Root, n => true);
            return map;
        }

        /// <summary>
        /// Writes the checked items into an empty map and returns it. A checked item goes under
        /// its nearest checked ancestor; with includeUncheckedParents the unchecked ancestors of
        /// checked items are kept too, so the items keep their place in the structure.
        /// </summary>
        public T ToCheckedMap<T>(T map, bool includeUncheckedParents) where T : ItemMap
        {
            map.Name = Name;
            WriteLevel(map, Root, n => n.Checked || includeUncheckedParents && n.Descendants().Any(d => d.Checked));
            return map;
        }

        private static void WriteLevel(ItemMap map, MapTreeNode node, Func<MapTreeNode, bool> keep)
        {
            foreach (var child in node.Children)
            {
                if (keep(child))
                {
                    string parentID = WrittenAncestor(map, node);
                    if (parentID == null)
                        map.Append(child.ID);
                    else
                        map.AppendChild(parentID, child.ID);
                }
                WriteLevel(map, child, keep);
            }
        }

        private static string WrittenAncestor(ItemMap map, MapTreeNode node)
        {
            for (; node != null && node.Parent != null; node = node.Parent)
                if (map.Contains(node.ID))
                    return node.ID;
            return null;
        }

        public MapTreeNode Find(string id)
        {
            if (string.IsNullOrEmpty(id)) return null;
            return Items.FirstOrDefault(n => string.Equals(n.ID, id, StringComparison.OrdinalIgnoreCase));
        }

        public int CheckedCount => Items.Count(n => n.Checked);

        /// <summary>
        /// Whether an item can move that way: up or down past a sibling (or, at the end of its
        /// level, into the neighbour of its parent), indent under the sibling before it, outdent
        /// beside its parent, or into the next/previous top-level item.
        /// </summary>
        public bool CanMove(MapTreeNode node, MoveTypes moveType)
        {
            if (node == null || node.Parent == null) return false;
            switch (moveType)
            {
                case MoveTypes.Up:
                    return node.PrevItem != null || node.Parent.PrevItem != null;
                case MoveTypes.Down:
                    return node.NextItem != null || node.Parent.NextItem != null;
                case MoveTypes.Indent:
                    return node.PrevItem != null;
                case MoveTypes.Outdent:
                    return node.Parent.Parent != null;
                case MoveTypes.NextRoot:
                    return node.Parent.Parent != null && TopAncestor(node).NextItem != null;
                case MoveTypes.PreviousRoot:
                    return node.Parent.Parent != null && TopAncestor(node).PrevItem != null;
                default:
                    return false;
            }
        }

        public bool Move(MapTreeNode node, MoveTypes moveType)
        {
            if (!CanMove(node, moveType)) return false;
            MapTreeNode target;
            switch (moveType)
            {
                case MoveTypes.Up:
                    if (node.PrevItem != null)
                        MoveTo(node, node.Parent, node.Parent.Children.IndexOf(node) - 1);
                    else
                        // First of its level: it becomes the last child of its parent's previous sibling.
                        MoveTo(node, target = node.Parent.PrevItem, target.Children.Count);
                    break;
                case MoveTypes.Down:
                    if (node.NextItem != null)
                        MoveTo(node, node.Parent, node.Parent.Children.IndexOf(node) + 1);
                    else
                        // Last of its level: it becomes the first child of its parent's next sibling.
                        MoveTo(node, node.Parent.NextItem, 0);
                    break;
                case MoveTypes.Indent:
                    target = node.PrevItem;
                    MoveTo(node, target, target.Children.Count);
                    break;
                case MoveTypes.Outdent:
                    target = node.Parent;
                    MoveTo(node, target.Parent, target.Parent.Children.IndexOf(target) + 1);
                    break;
                case MoveTypes.NextRoot:
                    MoveTo(node, TopAncestor(node).NextItem, 0);
                    break;
                case MoveTypes.PreviousRoot:
                    target = TopAncestor(node).PrevItem;
                    MoveTo(node, target, target.Children.Count);
                    break;
            }
            return true;
        }

        private static void MoveTo(MapTreeNode node, MapTreeNode parent, int index)
        {
            node.Parent.Children.Remove(node);
            parent.Children.Insert(Math.Min(index, parent.Children.Count), node);
            node.Parent = parent;
        }

        private static MapTreeNode TopAncestor(MapTreeNode node)
        {
            while (node.Parent != null && node.Parent.Parent != null) node = node.Parent;
            return node;
        }

        /// <summary>Adds an item after another at its level, or at the end of the top level.</summary>
        public MapTreeNode Add(string id, MapTreeNode after)
        {
            var parent = after?.Parent ?? Root;
            var node = new MapTreeNode(id, parent);
            parent.Children.Insert(after == null ? parent.Children.Count : parent.Children.IndexOf(after) + 1, node);
            return node;
        }

        public MapTreeNode AddChild(MapTreeNode parent, string id)
        {
            parent = parent ?? Root;
            var node = new MapTreeNode(id, parent);
            parent.Children.Add(node);
            return node;
        }

        /// <summary>Takes an item out; without its children they move up into its place.</summary>
        public void Delete(MapTreeNode node, bool withChildren)
        {
            if (node?.Parent == null) return;
            var parent = node.Parent;
            int index = parent.Children.IndexOf(node);
            parent.Children.RemoveAt(index);
            if (withChildren) return;
            foreach (var child in node.Children)
            {
                child.Parent = parent;
                parent.Children.Insert(index++, child);
            }
            node.Children.Clear();
        }

        public void Check(MapTreeNode node, bool value, bool withChildren)
        {
            node.Checked = value;
            if (withChildren)
                foreach (var d in node.Descendants()) d.Checked = value;
        }
    }
}
