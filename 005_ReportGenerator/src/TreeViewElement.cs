/*
 * Holds one node of the layout tree: a document element, a parent link and an observable list of
 * child nodes. Sibling lookups are derived from the node's position in Parent.Children. Parent and
 * Children are plain settable members that are not kept in step with each other, so code that
 * moves a node must both change the lists and reassign Parent.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

namespace ReportGenerator
{
    public class TreeViewElement
    {
        public string ID { get; set; }        
        public iDocumentElement DocumentElement { get; set; }
        public TreeViewElement Parent { get; set; }
        public ObservableCollection<TreeViewElement> Children { get; set; }
        public bool IsSelected { get; set; }

        /// <summary>
        /// The text the layout tree shows: the element's description, or its kind while it has none.
        /// </summary>
        public string DisplayTitle
        {
            get
            {
                if (!String.IsNullOrWhiteSpace(DocumentElement?.Description))
                    return DocumentElement.Description;
                // With no DocumentElement this yields null.
                return DocumentElement?.Type == ElementTypes.PageBreak ? "Page Break" : DocumentElement?.Type.ToString();
            }
        }

        /// <summary>
        /// An empty or null id gets a fresh GUID string. The node is not added to parent.Children
        /// here; the caller must do that.
        /// </summary>
        public TreeViewElement(iDocumentElement documentElement, TreeViewElement parent, string id = "" )
        {
            Children = new ObservableCollection<TreeViewElement>();
            DocumentElement = documentElement;
            Parent = parent;
            if (String.IsNullOrEmpty(id))
                ID = Guid.NewGuid().ToString();
            else
                ID = id;
        }

        public TreeViewElement NextItem
        {
            get
            {
                // Root nodes have no Parent, so both sibling lookups give null for them even when
                // other roots exist.
                if (Parent == null)
                    return null;

                var index = Parent.Children.IndexOf(this);
                // This also returns null when the node is missing from Parent.Children, because
                // IndexOf then gives -1.
                if (index < 0 || Parent.Children.Count <= (index + 1))
                    return null;

                return Parent.Children[index + 1];
            }
        }

        public TreeViewElement PrevItem
        {
            get
            {
                if (Parent == null)
                    return null;

                var index = Parent.Children.IndexOf(this);
                // Zero means the first child and -1 means this node is missing from
                // Parent.Children; both give null.
                if (index <= 0)
                    return null;

                return Parent.Children[index - 1];
            }
        }

        /// <summary>
        /// Detaches the node from Parent.Children and reports whether it was there; Parent itself
        /// stays set and the document element is not touched.
        /// </summary>
        public bool Remove()
        {
            if (Parent == null)
                return false;

            if (Parent.Children.Count == 0)
                return false;

            if (!Parent.Children.Contains(this))
                return false;

            Parent.Children.Remove(this);
            return true;
        }
    }
}
