/*
 * Keeps a tree of ids under a hidden Root node that has no id and is never yielded or written.
 * Top-level items have Root as their Parent. Every lookup walks the whole tree depth-first and
 * compares ids ignoring case, so the first match in preorder wins. The navigation methods that
 * return ids give "" rather than null when there is no answer. The changing methods edit the
 * Children lists directly and never check for duplicate ids. The XML and JSON readers add items
 * under whatever Root already holds, and subclasses pick the JSON id key through JsonIdKey.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>
    /// A named tree of item ids (storyboard ids in a lesson map, lesson ids in a course map).
    /// Ids are compared ignoring case. XML: &lt;map name&gt;&lt;item id&gt;&lt;item id/&gt;&lt;/item&gt;&lt;/map&gt;;
    /// JSON: { "name", "items": [ { "sbid", "children": [...] } ] }.
    /// </summary>
    public class ItemMap
    {
        /// <summary>
        /// Only Root has a null Parent. Every node made by MakeNode, CopyNode or the readers gets a
        /// parent.
        /// </summary>
        protected internal sealed class Node
        {
            public string ID;
            public Node Parent;
            public readonly List<Node> Children = new List<Node>();
        }

        /// <summary>
        /// Holds the top-level items. Linear starts below it, so Find, ToArray and Length never see
        /// Root itself.
        /// </summary>
        protected internal readonly Node Root = new Node();

        public string Name { get; set; }

        public ItemMap(string name) { Name = name ?? ""; }

        // ---- navigation over the tree ----

        protected IEnumerable<Node> Linear(Node from)
        {
            // Preorder: each node comes before its children. For A(B, C), D this yields A, B, C,
            // D, which is the "linear order" used throughout.
            foreach (var c in from.Children)
            {
                yield return c;
                foreach (var d in Linear(c)) yield return d;
            }
        }

        protected internal Node Find(string id)
        {
            if (string.IsNullOrEmpty(id)) return null;
            // A null or empty id gives null without walking the tree. When an id occurs more than
            // once, the earliest node in preorder is returned.
            return Linear(Root).FirstOrDefault(n => string.Equals(n.ID, id, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Number of items in the map, at every level.</summary>
        public int Length { get { return Linear(Root).Count(); } }

        public bool Contains(string id) { return Find(id) != null; }

        /// <summary>Every id in linear (depth-first) order.</summary>
        public string[] ToArray() { return Linear(Root).Select(n => n.ID).ToArray(); }

        /// <summary>
        /// The first top-level item is also the first in linear order, because preorder starts
        /// there.
        /// </summary>
        public string FirstID() { return Root.Children.Count > 0 ? Root.Children[0].ID : ""; }

        /// <summary>The parent's id, or "" at the top or when the id is not in the map.</summary>
        public string ParentOf(string id)
        {
            var n = Find(id);
            // The Parent == Root test makes top-level items report "".
            return n == null || n.Parent == null || n.Parent == Root ? "" : n.Parent.ID;
        }

        /// <summary>The first child's id ("" when none); with no id, the first top-level id.</summary>
        public string FirstChildOf(string id)
        {
            // An empty id stands for Root, so the result is the first top-level id.
            var n = string.IsNullOrEmpty(id) ? Root : Find(id);
            return n != null && n.Children.Count > 0 ? n.Children[0].ID : "";
        }

        public string FirstSiblingOf(string id)
        {
            var n = Find(id);
            // Parent is non-null for any node Find returns. An item that is already first among
            // its siblings returns its own id.
            return n == null ? "" : n.Parent.Children[0].ID;
        }

        public string NextSiblingOf(string id)
        {
            var n = Find(id);
            if (n == null) return "";
            // IndexOf compares node references, so a sibling with the same id can't be mistaken
            // for this node.
            int i = n.Parent.Children.IndexOf(n);
            return i + 1 < n.Parent.Children.Count ? n.Parent.Children[i + 1].ID : "";
        }

        public string PreviousSiblingOf(string id)
        {
            var n = Find(id);
            if (n == null) return "";
            int i = n.Parent.Children.IndexOf(n);
            return i > 0 ? n.Parent.Children[i - 1].ID : "";
        }

        /// <summary>The next id in linear order, or "" at the end.</summary>
        public string NextLinearOf(string id)
        {
            // Builds the full linear array on each call. With A, B, C, D and id "b", the index is
            // 1 and "C" is returned. An unknown id gives -1 and so "".
            var all = ToArray();
            int i = Array.FindIndex(all, s => string.Equals(s, id, StringComparison.OrdinalIgnoreCase));
            return i >= 0 && i + 1 < all.Length ? all[i + 1] : "";
        }

        public string PreviousLinearOf(string id)
        {
            var all = ToArray();
            int i = Array.FindIndex(all, s => string.Equals(s, id, StringComparison.OrdinalIgnoreCase));
            // An unknown id (-1) and the first item (0) both give "".
            return i > 0 ? all[i - 1] : "";
        }

        /// <summary>The id at a place relative to another: _current, _parent, _topAncestor,
        /// _firstChild, _lastChild, _lastDescendant, _nextSibling, _previousSibling, _next,
        /// _previous, _first, _last. Unknown places and missing ids give "".</summary>
        public string RelativeOf(string id, string relativeLocation)
        {
            var n = Find(id);
            if (n == null) return "";
            // The location is lower-cased, so "_NextSibling" and "_nextsibling" both match.
            switch ((relativeLocation ?? "").ToLowerInvariant())
            {
                case "_current": return n.ID;
                case "_parent": return ParentOf(id);
                case "_topancestor":
                    while (n.Parent != Root) n = n.Parent;
                    return n.ID;
                case "_firstchild": return FirstChildOf(id);
                case "_lastchild": return n.Children.Count > 0 ? n.Children[n.Children.Count - 1].ID : "";
                case "_lastdescendant":
                    // The last node of n's preorder walk is its deepest last descendant. With no
                    // children, LastOrDefault gives null and the result is "".
                    var last = Linear(n).LastOrDefault();
                    return last != null ? last.ID : "";
                case "_nextsibling": return NextSiblingOf(id);
                case "_previoussibling": return PreviousSiblingOf(id);
                case "_next": return NextLinearOf(id);
                case "_previous": return PreviousLinearOf(id);
                // _first and _last ignore where id sits, but still need it to be in the map
                // because of the early return.
                case "_first": return FirstID();
                case "_last":
                    var all = ToArray();
                    return all.Length > 0 ? all[all.Length - 1] : "";
                default: return "";
            }
        }

        // ---- changes ----

        protected Node MakeNode(string id, Node parent)
        {
            // No check is made against ids already in the map, so an existing id is added again as
            // a separate node.
            return new Node { ID = id, Parent = parent };
        }

        /// <summary>
        /// A deep copy re-parented to parent, so the copy shares no nodes with the source and later
        /// changes to one leave the other alone.
        /// </summary>
        protected static Node CopyNode(Node source, Node parent)
        {
            var n = new Node { ID = source.ID, Parent = parent };
            foreach (var c in source.Children) n.Children.Add(CopyNode(c, n));
            return n;
        }

        protected void AppendUnder(Node parent, string id)
        {
            parent.Children.Add(MakeNode(id, parent));
        }

        protected void AppendMapUnder(Node parent, ItemMap map)
        {
            if (map == null) return;
            // Copies the other map's top-level items, with their subtrees, after parent's existing
            // children.
            foreach (var c in map.Root.Children) parent.Children.Add(CopyNode(c, parent));
        }

        public void Append(string id) { AppendUnder(Root, id); }

        public void Append(string[] ids)
        {
            // A null array appends nothing.
            foreach (var id in ids ?? new string[0]) Append(id);
        }

        /// <summary>Appends id under a parent (at the top level when parentID is empty).</summary>
        public void AppendChild(string parentID, string id)
        {
            // An empty parentID means the top level. An unknown parent throws instead of
            // appending.
            var p = string.IsNullOrEmpty(parentID) ? Root : Find(parentID);
            if (p == null) throw new ArgumentException("The map has no item " + parentID, nameof(parentID));
            AppendUnder(p, id);
        }

        public void AppendChild(string parentID, string[] ids)
        {
            foreach (var id in ids ?? new string[0]) AppendChild(parentID, id);
        }

        public void AppendChild(string parentID, ItemMap map)
        {
            // Unlike the string overloads, an empty parentID is not read as the top level:
            // Find("") gives null, so this throws.
            var p = Find(parentID);
            if (p == null) throw new ArgumentException("The map has no item " + parentID, nameof(parentID));
            AppendMapUnder(p, map);
        }

        /// <summary>Puts id right after an existing item, as its next sibling.</summary>
        public void InsertAfter(string existingID, string id)
        {
            var n = Find(existingID);
            if (n == null) throw new ArgumentException("The map has no item " + existingID, nameof(existingID));
            // When the existing item is last, index + 1 equals Count, which List.Insert accepts as
            // an append.
            n.Parent.Children.Insert(n.Parent.Children.IndexOf(n) + 1, MakeNode(id, n.Parent));
        }

        /// <summary>Puts ids, in order, right before an existing item.</summary>
        public void InsertBefore(string existingID, string[] ids)
        {
            var n = Find(existingID);
            if (n == null) throw new ArgumentException("The map has no item " + existingID, nameof(existingID));
            int i = n.Parent.Children.IndexOf(n);
            // Incrementing i keeps the given order. Inserting X, Y before C in A, C gives A, X, Y,
            // C.
            foreach (var id in ids ?? new string[0]) n.Parent.Children.Insert(i++, MakeNode(id, n.Parent));
        }

        protected void InsertMapBefore(string existingID, ItemMap map)
        {
            var n = Find(existingID);
            if (n == null) throw new ArgumentException("The map has no item " + existingID, nameof(existingID));
            int i = n.Parent.Children.IndexOf(n);
            // Copies the map's top-level subtrees, in order, into the slot before the existing
            // item.
            foreach (var c in map.Root.Children) n.Parent.Children.Insert(i++, CopyNode(c, n.Parent));
        }

        /// <summary>Takes an item out; with removeChildren false its children move up into its place.</summary>
        public void Remove(string id, bool removeChildren)
        {
            var n = Find(id);
            if (n == null) return;
            // An unknown id was already ignored. With removeChildren true the whole subtree goes.
            int i = n.Parent.Children.IndexOf(n);
            n.Parent.Children.RemoveAt(i);
            if (!removeChildren)
            {
                foreach (var c in n.Children)
                {
                    c.Parent = n.Parent;
                    // The children fill the removed node's slot in order and are re-parented. P:
                    // A, N(B, C), D becomes A, B, C, D, and ParentOf("B") then gives P.
                    n.Parent.Children.Insert(i++, c);
                }
            }
        }

        protected void CopyTreeInto(ItemMap target)
        {
            // The target's existing items stay; the copies are added after them.
            foreach (var c in Root.Children) target.Root.Children.Add(CopyNode(c, target.Root));
        }

        /// <summary>A map of the same ids with every item at the top level, in linear order.</summary>
        protected void FlattenInto(ItemMap target)
        {
            // Nesting is lost: A(B), C becomes A, B, C, all at the top level.
            foreach (var id in ToArray()) target.Append(id);
        }

        /// <summary>The map of the descendants of id (its children at the top).</summary>
        protected void DescendantsInto(string id, ItemMap target)
        {
            var n = Find(id);
            if (n == null) return;
            // Only n's children are copied, to the target's top level; n itself is left out.
            foreach (var c in n.Children) target.Root.Children.Add(CopyNode(c, target.Root));
        }

        // ---- XML and JSON ----

        internal XmlElement ToXml(XmlDocument doc)
        {
            if (doc == null) doc = new XmlDocument();
            XmlElement e = doc.CreateElement("map");
            e.SetAttribute("name", Name ?? "");
            // Root writes no element of its own; its children become the <item> children of <map>.
            WriteNodes(doc, e, Root);
            return e;
        }

        private static void WriteNodes(XmlDocument doc, XmlElement parent, Node node)
        {
            foreach (var c in node.Children)
            {
                var ce = doc.CreateElement("item");
                ce.SetAttribute("id", c.ID ?? "");
                // Each item's children are written before the item is attached, keeping document
                // order.
                WriteNodes(doc, ce, c);
                parent.AppendChild(ce);
            }
        }

        protected void ReadXml(XmlElement e)
        {
            // A missing name attribute gives "". Items are added after any already under Root.
            Name = e.GetAttribute("name");
            ReadNodes(e, Root);
        }

        private void ReadNodes(XmlElement e, Node parent)
        {
            foreach (XmlNode x in e.ChildNodes)
            {
                // Only <item> elements count. A missing id becomes "" and is kept, unlike the JSON
                // reader, which skips it.
                if (x is XmlElement ie && ie.LocalName == "item")
                {
                    var n = MakeNode(ie.GetAttribute("id"), parent);
                    parent.Children.Add(n);
                    ReadNodes(ie, n);
                }
            }
        }

        /// <summary>
        /// The key each item's id is written under and first looked for when reading.
        /// </summary>
        protected virtual string JsonIdKey { get { return "id"; } }

        internal JObject ToJson()
        {
            return new JObject { ["name"] = Name ?? "", ["items"] = NodesToJson(Root) };
        }

        private JArray NodesToJson(Node node)
        {
            var arr = new JArray();
            foreach (var c in node.Children)
            {
                // Items without children get no "children" key.
                var o = new JObject { [JsonIdKey] = c.ID };
                if (c.Children.Count > 0) o["children"] = NodesToJson(c);
                arr.Add(o);
            }
            return arr;
        }

        protected void ReadJson(JObject json, List<string> errors)
        {
            // A missing name gives "". As with XML, items are added after any already under Root.
            Name = (string)json["name"] ?? "";
            ReadJsonNodes(json["items"] as JArray, Root, errors);
        }

        private void ReadJsonNodes(JArray arr, Node parent, List<string> errors)
        {
            if (arr == null) return;
            foreach (var t in arr)
            {
                // An object item is read from JsonIdKey, falling back to "id". With key "sbid",
                // {"id": "x"} still yields x. A bare string token is taken as the id itself.
                string id = t is JObject o ? (string)o[JsonIdKey] ?? (string)o["id"] : (string)t;
                // A blank id is reported and skipped together with any children it lists.
                if (string.IsNullOrWhiteSpace(id))
                {
                    errors?.Add("map '" + Name + "': an item has no " + JsonIdKey);
                    continue;
                }
                var n = MakeNode(id, parent);
                parent.Children.Add(n);
                // Only object items can carry "children".
                if (t is JObject jo) ReadJsonNodes(jo["children"] as JArray, n, errors);
            }
        }
    }
}
