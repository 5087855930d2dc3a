/*
 * Extends TreeView with editing operations on a tree whose items are TreeViewElement nodes:
 * expanding and collapsing by ID, searching, and checking and carrying out moves and deletes.
 * MoveNode first calls CanMoveNode, which judges position and the Indent, Outdent and root-hopping
 * cases and hands Up and cross-parent moves to CanMoveType for the rules between Column and
 * Row-like elements. Moves and deletes edit Children lists, reassign Parent and go through
 * RemoveNode, so the parent's document container loses the element too; root-level changes cast
 * ItemsSource to ObservableCollection<TreeViewElement>. Container lookups recurse through
 * generated TreeViewItems, while GetNodeByID walks the data tree. ReadOnly disables moving and
 * deleting.
 */
using RichTextBoxToolBar;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ReportGenerator
{
    public class TreeViewEx : TreeView
    {
        public enum InsertMarkLocations { Invalid = -1, AboveNode, BelowNode };

        /// <summary>
        /// Backing field for SelectedNode; setting the property to null clears only this field, and
        /// the earlier container keeps its IsSelected value.
        /// </summary>
        private TreeViewItem _selectedNode;
        public bool ReadOnly { get; set; }
        static TreeViewEx()
        {
            

        }
        public TreeViewItem SelectedNode
        {
            get { return _selectedNode; }
            set
            {
                _selectedNode = value;
                // Setting IsSelected on the container makes that item the TreeView's SelectedItem.
                if (_selectedNode != null)
                {
                    _selectedNode.SetValue(TreeViewItem.IsSelectedProperty, true);
                }
            }
        }
        public TreeViewElement SelectedElement
        {
            get
            {
                // SelectedItem is the bound data item, so this is null when nothing is selected or
                // when the item is not a TreeViewElement.
                if (SelectedItem == null)
                    return null;

                return SelectedItem as TreeViewElement;
            }
        }
        /// <summary>
        /// Only root items are examined, because GetExpandedNodeList does not descend; an expanded
        /// child inside an expanded root is not listed.
        /// </summary>
        public ReadOnlyCollection<TreeViewElement> ExpandedNodes
        {
            get
            {
                ObservableCollection<TreeViewElement> expandedNodesList = new ObservableCollection<TreeViewElement>();
                return new ReadOnlyCollection<TreeViewElement>(GetExpandedNodeList(this.Items));
            }
        }
        protected ObservableCollection<TreeViewElement> GetExpandedNodeList(ItemCollection items)
        {
            ObservableCollection<TreeViewElement> col = new ObservableCollection<TreeViewElement>();
            // The foreach casts each item, so an item of another type throws InvalidCastException.
            // A root counts only when its container has been generated, has children and is
            // expanded.
            foreach (TreeViewElement item in items)
            {
                var generator = this.ContainerFromItem(this.ItemContainerGenerator, item);

                if (generator != null)
                {
                    if (generator.HasItems && generator.IsExpanded)
                    {
                        col.Add(item);
                    }
                }
            }
            return col;
        }
        /// <summary>
        /// Clears SelectedNode first, then unselects each generated root container and returns
        /// focus to the tree; nested containers are not visited.
        /// </summary>
        public void DeselectAll()
        {
            SelectedNode = null;
            foreach (TreeViewElement item in this.Items)
            {
                TreeViewItem generator = this.ContainerFromItem(this.ItemContainerGenerator, item);
                if (generator != null)
                {
                    generator.IsSelected = false;
                    this.Focus();
                }
            }
        }
        /// <summary>
        /// ExpandSubtree opens a root and every descendant under it; roots without a generated
        /// container or without children are left alone.
        /// </summary>
        public void ExpandAll()
        {
            foreach (TreeViewElement item in this.Items)
            {
                var generator = this.ContainerFromItem(this.ItemContainerGenerator, item);

                if (generator != null)
                {
                    if (generator.HasItems)
                    {
                        generator.ExpandSubtree();
                    }
                }
            }
        }
        public void ExpandNodesByID(string[] ids)
        {
            if (ids == null || ids.Length == 0)
                return;

            // Copied into a list so the recursion can test membership with Contains.
            ExpandIDs(this.Items, new List<string>(ids));
        }
        protected void ExpandIDs(ItemCollection items, List<string> ids)
        {
            foreach (TreeViewElement item in items)
            {
                TreeViewItem generator = this.ContainerFromItem(this.ItemContainerGenerator, item);
                if (generator != null)
                {
                    // A matching ID opens the whole subtree beneath it, and the walk still
                    // descends, so deeper IDs in the list match as well; only nodes reached
                    // through generated containers are checked.
                    if (ids.Contains(item.ID))
                        generator.ExpandSubtree();

                    ExpandIDs(generator.Items, ids);
                }
            }
        }
        /// <summary>
        /// Collapses only root containers; nested items keep their own IsExpanded values and show
        /// that way when the root is reopened.
        /// </summary>
        public void CollapseAll()
        {
            foreach (TreeViewElement item in this.Items)
            {
                var generator = this.ContainerFromItem(this.ItemContainerGenerator, item);

                if (generator != null)
                {
                    if (generator.HasItems && generator.IsExpanded)
                    {
                        generator.IsExpanded = false;
                    }
                }
            }
        }
        public void CollapseNodesByID(string[] ids)
        {
            if (ids == null || ids.Length == 0)
                return;

            CollapseIDs(this.Items, new List<string>(ids));
        }
        protected void CollapseIDs(ItemCollection items, List<string> ids)
        {
            foreach (TreeViewElement item in items)
            {
                TreeViewItem generator = this.ContainerFromItem(this.ItemContainerGenerator, item);
                if (generator != null)
                {
                    // Unlike ExpandIDs, this closes only the matched node, then keeps descending
                    // so that listed descendants close too.
                    if (ids.Contains(item.ID))
                        generator.IsExpanded = false;

                    CollapseIDs(generator.Items, ids);
                }
            }
        }
        public bool ContainsNode(TreeViewElement item)
        {
            if (item == null)
                return false;

            return ContainsNode(this.Items, item);
        }
        /// <summary>
        /// Checks this level by equality, then descends into each child that has children, through
        /// its generated container. Example: a node two levels deep is found only if the containers
        /// of its root and its parent both exist.
        /// </summary>
        public bool ContainsNode(ItemCollection items, TreeViewElement item)
        {
            if (items == null)
                return false;

            if (items.Contains(item))
                return true;

            foreach (TreeViewElement childItem in items)
            {
                if (childItem.Children.Count > 0)
                {
                    // A parent with children that has no generated container is skipped.
                    TreeViewItem generator = this.ContainerFromItem(this.ItemContainerGenerator, childItem);
                    if (generator != null && ContainsNode(generator.Items, item))
                        return true;
                }
            }

            return false;
        }
        /// <summary>
        /// Uses the tree's current SelectedItem; a selection of another type counts as null and
        /// gives false.
        /// </summary>
        public bool CanMoveNode(MoveTypes moveType)
        {
            return this.CanMoveNode(this.SelectedItem as TreeViewElement, moveType);
        }
        /// <summary>
        /// Accepts a container whose Header is the bound TreeViewElement and applies the element
        /// rules to it; any other header yields false.
        /// </summary>
        public bool CanMoveNode(TreeViewItem item, MoveTypes moveType)
        {
            if (item == null)
                return false;

            if (item.HasHeader == false)
                return false;

            if ((item.Header is TreeViewElement) == false)
                return false;

            return this.CanMoveNode(item.Header as TreeViewElement, moveType);
        }
        /// <summary>
        /// Applies the document-model rules for Up and Down. Within one parent, any listed type may
        /// move. Across parents, a Column may land only in a previous or next sibling that is a
        /// Row, and a Row, Paragraph, Graphic or PageBreak only in one that is a Column. Other
        /// types, and Indent and Outdent, yield false. Example: a Paragraph first in column C2,
        /// whose previous sibling is column C1, passes for Up, and MoveNode then appends it to C1.
        /// </summary>
        private bool CanMoveType(TreeViewElement node, MoveTypes moveType)
        {
            try
            {
                switch (moveType)
                {
                    case MoveTypes.Up:
                        switch (node.DocumentElement.Type)
                        {
                            case ElementTypes.Column:
                                if (node.PrevItem != null)
                                    return true;
                                else if (node.Parent != null)
                                {
                                    if (node.Parent.PrevItem == null)
                                        return false;
                                    else
                                    {
                                        return node.Parent.PrevItem.DocumentElement.Type == ElementTypes.Row;
                                    }
                                }
                                else
                                {
                                    return false;
                                }
                            case ElementTypes.Row:
                            case ElementTypes.Paragraph:
                            case ElementTypes.Graphic:
                            case ElementTypes.PageBreak:
                                //Is there another widget at this level
                                if (node.PrevItem != null)
                                    return true;
                                //Is the parent a column?
                                else if(node.Parent != null)
                                {
                                    if (node.Parent.PrevItem == null)
                                        return false;
                                    else
                                    {
                                        return node.Parent.PrevItem.DocumentElement.Type == ElementTypes.Column;
                                    }
                                }                                
                                else if (node.Parent == null)
                                {
                                    //Is the node first at the root level
                                    var index = Items.IndexOf(node);
                                    if (index == 0)
                                        return false;
                                    else
                                        return true;
                                }
                                else
                                    return false;
                            default:
                                return false;
                        }
                    case MoveTypes.Down:
                        switch (node.DocumentElement.Type)
                        {
                            case ElementTypes.Column:
                                if (node.NextItem != null)
                                    return true;
                                else if (node.Parent != null)
                                {
                                    if (node.Parent.NextItem == null)
                                        return false;
                                    else
                                    {
                                        return node.Parent.NextItem.DocumentElement.Type == ElementTypes.Row;
                                    }
                                }
                                else
                                {
                                    return false;
                                }
                            case ElementTypes.Row:
                            case ElementTypes.Paragraph:
                            case ElementTypes.Graphic:
                            case ElementTypes.PageBreak:
                                //Is there another widget at this level
                                if (node.NextItem != null)
                                    return true;
                                //Is the parent a column?
                                else if(node.Parent != null)
                                {
                                    if (node.Parent.NextItem == null)
                                        return false;
                                    else
                                    {
                                        return node.Parent.NextItem.DocumentElement.Type == ElementTypes.Column;
                                    }
                                }                                
                                else if (node.Parent == null)
                                {
                                    //Is the node last at the root level
                                    var index = Items.IndexOf(node);
                                    if (index == Items.Count -1)
                                        return false;
                                    else
                                        return true;
                                }
                                else
                                    return false;
                            default:
                                return false;
                        }
                    case MoveTypes.Indent:
                        break;
                    case MoveTypes.Outdent:
                        break;
                    default:
                        break;
                }
                return false;
            }
            catch (Exception ex)
            {
                // Any exception, such as one from a node whose DocumentElement is null, is
                // rethrown carrying only its message; CanMoveNode catches it and answers false.
                throw new Exception(ex.Message);
            }
        }
        /// <summary>
        /// Decides whether a move is allowed from the node's position and hands the type rules to
        /// CanMoveType where they apply. Any exception is logged to the console and treated as
        /// false, so callers only ever see a false answer.
        /// </summary>
        public bool CanMoveNode(TreeViewElement node, MoveTypes moveType)
        {
            if (ReadOnly)
                return false;

            if (node == null)
                return false;

            try
            {
                switch (moveType)
                {
                    case MoveTypes.Up:
                        //Check if we are at the front of the row                    
                        if (node.PrevItem == null)
                        {
                            if (node.Parent == null)
                            {
                                var index = Items.IndexOf(node);
                                if (index == 0)
                                    return false;
                                else
                                    return CanMoveType(node, moveType);
                            }
                            else
                            {
                                //Check if we are first in the column
                                TreeViewElement wg = node.Parent as TreeViewElement;
                                // Worked case: if the node is first in its parent, and that parent
                                // is first in the grandparent or has no grandparent (wgIndex -1),
                                // there is nowhere to go and the answer is false.
                                int childIndex = wg.Children.IndexOf(node);
                                if (childIndex - 1 < 0)
                                {
                                    TreeViewElement parentWg = wg.Parent as TreeViewElement;
                                    int wgIndex = parentWg == null ? -1 : parentWg.Children.IndexOf(wg);
                                    if (wgIndex - 1 < 0)
                                        return false;
                                    else
                                        return CanMoveType(node, moveType);
                                }
                                else
                                    return CanMoveType(node, moveType);
                            }                                  
                        }
                        return CanMoveType(node, moveType);
                    case MoveTypes.Down:
                        //Check if we are at the end of the row
                        if (node.NextItem == null)
                        {
                            if (node.Parent == null)
                            {
                                var index = Items.IndexOf(node);
                                // A root that is not last may always move down; no type rule
                                // applies at root level.
                                if (index == Items.Count - 1)
                                    return false;
                                else
                                    return true;
                            }
                            else
                            {
                                //Check if we are at the second column
                                if (node.Parent.NextItem != null)
                                {
                                    //Check if we are in the second column
                                    // The next container must take the node's type, as for Up;
                                    // else the report model could not hold the moved element.
                                    if (node.Parent.Parent != null)
                                        return CanMoveType(node, moveType);
                                    else
                                        return false;
                                }
                                else
                                    return false;
                            }                                       
                        }
                        else
                        {
                            // A next sibling always allows Down; unlike Up, no type check is made
                            // here.
                            return true;
                        }                        
                    case MoveTypes.Indent:
                        // Indent needs a previous sibling, which becomes the new parent, so it
                        // must be a container to hold the node in the report model.
                        return (node.PrevItem?.DocumentElement is iDocumentContainer);                                         
                    case MoveTypes.Outdent:
                        // Outdent needs a parent and a grandparent, which MoveNode dereferences
                        // after the node has been removed.
                        return (node.Parent?.Parent != null);
                    case MoveTypes.NextRoot:
                        if(node.Parent != null)
                        {
                            TreeViewElement rootNode = this.GetTopAncestor(node);
                            if (rootNode.NextItem != null)
                                return true;
                            else
                                return false;
                        }
                        else
                            return false;                      
                    case MoveTypes.PreviousRoot:
                        // This tests rootNode.PrevItem the way NextRoot tests NextItem. Top
                        // ancestors have no Parent, so these links are null and both cases always
                        // return false.
                        if (node.Parent != null)
                        {
                            TreeViewElement rootNode = this.GetTopAncestor(node);
                            if (rootNode.PrevItem != null)
                                return true;
                            else
                                return false;
                        }
                        else
                            return false;
                    default:
                        return false;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Update Layout Map buttons error. " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Follows Parent links up to the node with no parent; the result is right only while
        /// Parent is kept in step with the Children lists.
        /// </summary>
        public TreeViewElement GetTopAncestor(TreeViewElement node)
        {
            if (node == null)
                return null;

            while (node.Parent != null)
            {
                node = node.Parent;
            }

            return node;
        }
        public bool MoveNode(MoveTypes moveType)
        {
            return MoveNode(this.SelectedItem as TreeViewElement, moveType);
        }
        /// <summary>
        /// Requires node.Parent to be set. Takes the node out of its parent's Children and, when
        /// the parent's element is an iDocumentContainer, removes its document element from there
        /// too; node.Parent stays unchanged for the caller to reassign.
        /// </summary>
        private void RemoveNode(TreeViewElement node)
        {
            node.Parent.Children.Remove(node);

            iDocumentContainer documentContainer = node.Parent.DocumentElement as iDocumentContainer;
            if (documentContainer != null)
                documentContainer.Children.Remove(node.DocumentElement);
        }
        /// <summary>
        /// Runs CanMoveNode first and returns false when it refuses. Every branch lets RemoveNode
        /// read the old node.Parent before Parent is reassigned, so that order must be kept.
        /// </summary>
        public bool MoveNode(TreeViewElement node, MoveTypes movementType)
        {
            TreeViewElement swapItem = null;

            TreeViewElement selectedItem = this.SelectedItem as TreeViewElement;

            try
            {
                if (CanMoveNode(node, movementType) == false)
                    return false;

                switch (movementType)
                {
                    case MoveTypes.Up:
                        if (node.PrevItem != null)
                        {
                            //Swap it
                            swapItem = node.PrevItem;

                            //Remove from tree and swap
                            RemoveNode(node);
                            // Inserting at the sibling's own index puts the node just before it.
                            // Example: children [A, B, C], moving C: after removal [A, B], B sits
                            // at 1, so C goes in at 1, giving [A, C, B].
                            swapItem.Parent.Children.Insert(swapItem.Parent.Children.IndexOf(swapItem), node);
                        }
                        else
                        {
                            if (node.Parent == null)
                            {
                                //At first item in root
                                int index = this.Items.IndexOf(node);
                                if (index == 0)
                                    return false;

                                // Root items are changed through the bound source collection, so
                                // ItemsSource must be an ObservableCollection<TreeViewElement>;
                                // otherwise an exception follows and the catch below returns
                                // false.
                                var items = (ObservableCollection<TreeViewElement>)this.ItemsSource;
                                items.Remove(node);
                                items.Insert(index - 1, node);
                            }
                            else
                            {
                                //Find the last column in the prev row
                                swapItem = node.Parent.PrevItem;

                                //Remove from tree and swap
                                RemoveNode(node);
                                // Crossing up, the node becomes the last child of its parent's
                                // previous sibling.
                                swapItem.Children.Add(node);

                                node.Parent = swapItem;
                            }
                        }
                        break;
                    case MoveTypes.Down:
                        if (node.NextItem != null)
                        {
                            //Swap it
                            swapItem = node.NextItem;

                            //Remove from tree and swap
                            RemoveNode(node);
                            // Index + 1 puts the node just after its former next sibling. Example:
                            // [A, B, C], moving A: after removal [B, C], B sits at 0, so A goes in
                            // at 1, giving [B, A, C].
                            swapItem.Parent.Children.Insert(swapItem.Parent.Children.IndexOf(swapItem) + 1, node);
                        }
                        else
                        {
                            if (node.Parent == null)
                            {
                                //At last item in root
                                int index = this.Items.IndexOf(node);
                                if (index == this.Items.Count - 1)
                                    return false;

                                var items = (ObservableCollection<TreeViewElement>)this.ItemsSource;
                                items.Remove(node);
                                items.Insert(index + 1, node);
                            }
                            else
                            {
                                //Find the next column in the next row
                                swapItem = node.Parent.NextItem;

                                //Remove from tree and swap
                                RemoveNode(node);
                                // Crossing down, the node becomes the first child of its parent's
                                // next sibling.
                                swapItem.Children.Insert(0,node);

                                node.Parent = swapItem;
                            }
                        }
                        break;
                    case MoveTypes.Indent:
                        //The previous item becomes the parent item
                        swapItem = node.PrevItem;

                        //Remove from tree and swap
                        RemoveNode(node);
                        // The previous sibling, a container by CanMoveNode's Indent rule, receives
                        // the node as its last child.
                        swapItem.Children.Add(node);

                        node.Parent = swapItem;

                        break;
                    case MoveTypes.Outdent:
                        //The parent becomes the previous item
                        swapItem = node.Parent;

                        //Remove from tree and swap
                        RemoveNode(node);
                        // The node lands directly after its former parent in the grandparent's
                        // Children.
                        swapItem.Parent.Children.Insert(swapItem.Parent.Children.IndexOf(swapItem) + 1, node);

                        node.Parent = swapItem.Parent;

                        break;
                    case MoveTypes.NextRoot:
                        //Next window
                        swapItem = this.GetTopAncestor(node).NextItem;

                        //Remove from tree and swap
                        RemoveNode(node);
                        swapItem.Children.Insert(0, node);

                        node.Parent = swapItem;

                        break;
                    case MoveTypes.PreviousRoot:
                        //Prev window
                        swapItem = this.GetTopAncestor(node).PrevItem;

                        //Remove from tree and swap
                        RemoveNode(node);
                        swapItem.Children.Add(node);

                        node.Parent = swapItem;

                        break;
                    default:
                        return false;
                }

                // Called after the switch with the node's new previous sibling, which may be null.
                AfterMoveActions(node.PrevItem);
            }
            catch (Exception e)
            {
                // Changes made before an exception are not undone; the method only logs the
                // exception and returns false.
                Console.WriteLine(e.ToString());
                return false;
            }
            return true;
        }
        /// <summary>
        /// Removes the node and reinserts it at the same index, so the collection raises change
        /// notifications and the bound view rebuilds that item. A null node is ignored, and
        /// node.Parent must be set.
        /// </summary>
        public void AfterMoveActions(TreeViewElement node)
        {
            if (node == null)
                return;

            //Force IU to redraw
            int index = node.Parent.Children.IndexOf(node);
            node.Parent.Children.Remove(node);
            node.Parent.Children.Insert(index, node);
        }
        public TreeViewElement GetNodeByID(string id)
        {
            return GetNodeByID(this.Items, id);
        }
        /// <summary>
        /// Depth-first, pre-order search over the data Children rather than the containers, so
        /// collapsed nodes and nodes without a container are found too. The first match wins, and a
        /// null, empty or whitespace ID returns null.
        /// </summary>
        protected TreeViewElement GetNodeByID(ItemCollection items, string id)
        {
            if (id == null || string.IsNullOrWhiteSpace(id))
                return null;

            foreach (TreeViewElement item in items)
            {
                if (item.ID == id)
                {
                    return item;
                }

                // item.Children is an IList<TreeViewElement>, so this call goes to the overload
                // below.
                TreeViewElement child = GetNodeByID(item.Children, id);
                if (child != null)
                {
                    return child;
                }
            }

            return null;
        }
        /// <summary>
        /// The same walk as above, over child lists; a null or empty list ends that branch with
        /// null.
        /// </summary>
        protected TreeViewElement GetNodeByID(IList<TreeViewElement> nodes, string name)
        {
            if (nodes == null || nodes.Count == 0)
                return null;

            foreach (TreeViewElement node in nodes)
            {
                if (node.ID == name)
                {
                    return node;
                }

                TreeViewElement child = GetNodeByID(node.Children, name);
                if (child != null)
                {
                    return child;
                }
            }

            return null;
        }
        public bool CanDeleteNode()
        {
            return CanDeleteNode(this.SelectedItem as TreeViewElement);
        }
        /// <summary>
        /// Only ReadOnly and a null node block deletion; any position in the tree is allowed.
        /// </summary>
        public bool CanDeleteNode(TreeViewElement node)
        {
            if (ReadOnly)
                return false;

            if (node == null)
                return false;

            return true;
        }
        public void DeleteNode(bool deleteChildren)
        {
            DeleteNode(this.SelectedItem as TreeViewElement, deleteChildren);
        }
        public void DeleteNode(TreeViewElement node, bool deleteChildren)
        {
            if (this.CanDeleteNode(node) == false)
                return;

            TreeViewElement selectedItem = this.SelectedItem as TreeViewElement;

            TreeViewElement itemToActivate = null;

            // With deleteChildren, or for a leaf, the subtree goes with the node. The next
            // selection is the next sibling, else the previous one, else the parent, else none.
            if (deleteChildren || node.Children.Count == 0)
            {
                //Get an item to activate when we are finished
                if (node.NextItem != null)
                    itemToActivate = node.NextItem;
                else if (node.PrevItem != null)
                    itemToActivate = node.PrevItem;
                else
                {
                    itemToActivate = node.Parent == null ? null : node.Parent;
                }
            }
            else
            {
                //Get an item to activate when we are finished
                itemToActivate = node.Children[0];

                //Move the child nodes
                while (node.Children.Count > 0)
                {
                    //Swap it
                    TreeViewElement child = node.Children[0];

                    // Children are promoted one at a time from index 0, each inserted just before
                    // the node in the node's own parent or among the roots. Example: P has [X, N,
                    // Y] and N has [c1, c2]: c1 goes in at 1, giving [X, c1, N, Y], then c2 at 2,
                    // giving [X, c1, c2, N, Y], so their order is kept.
                    child.Remove();
                    child.Parent = node.Parent;
                    if (node.Parent != null)
                        node.Parent.Children.Insert(node.Parent.Children.IndexOf(node), child);
                    else
                    {
                        ObservableCollection<TreeViewElement> roots = (ObservableCollection<TreeViewElement>)this.ItemsSource;
                        roots.Insert(roots.IndexOf(node), child);
                    }
                }
            }

            // Roots have no parent to remove them from, so they are taken out of the bound source
            // collection instead.
            if (node.Parent != null)
                RemoveNode(node);
            else
            {
                ObservableCollection<TreeViewElement> col = (ObservableCollection<TreeViewElement>)this.ItemsSource;
                col.Remove(node);
            }

            if (itemToActivate == null)
                return;

            // Reselects only when the removal left nothing selected, or moved the selection off
            // the item that was selected before. The result of ContainerFromItem is used directly,
            // so itemToActivate needs a generated container here.
            if (this.SelectedItem == null)
            {
                this.ContainerFromItem(itemToActivate).IsSelected = true;
            }
            else
            {
                if (this.SelectedElement != selectedItem)
                {
                    this.ContainerFromItem(itemToActivate).IsSelected = true;
                }
            }
        }
        /// <summary>
        /// Looks for a node's generated TreeViewItem: first among the roots, then, for each
        /// generated root container, among its direct children, then deeper through the private
        /// overload. Returns null when no container has been generated for the node.
        /// </summary>
        public TreeViewItem ContainerFromItem(TreeViewElement item)  
        {
            if (item == null)
                return null;

            ItemContainerGenerator itemContainerGenerator = this.ItemContainerGenerator;
            TreeViewItem t = (TreeViewItem)itemContainerGenerator.ContainerFromItem(item);

            if (t != null)
                return t;

            foreach (object i in itemContainerGenerator.Items)
            {
                TreeViewItem treeViewItem = itemContainerGenerator.ContainerFromItem(i) as TreeViewItem;

                if (treeViewItem != null)
                {
                    t = treeViewItem.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
                    
                    if (t != null)                    
                        return t;                    

                    t = ContainerFromItem(treeViewItem.ItemContainerGenerator, item);
                    if (t != null)
                        return t;
                }
            }

            return null;
        }   
        /// <summary>
        /// Depth-first search for the item's container, starting from one generator; the own
        /// generator of each generated child container is searched in turn.
        /// </summary>
        private TreeViewItem ContainerFromItem(ItemContainerGenerator containerGenerator, TreeViewElement item)
        {
            TreeViewItem t = (TreeViewItem)containerGenerator.ContainerFromItem(item);

            if (t != null)
                return t;
            
            foreach (object i in containerGenerator.Items)
            {
                TreeViewItem treeViewItem = containerGenerator.ContainerFromItem(i) as TreeViewItem;

                if (treeViewItem != null)
                {
                    t = treeViewItem.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
                    
                    if (t != null)
                        return t;
                    
                    t = ContainerFromItem(treeViewItem.ItemContainerGenerator, item);
                    if (t != null)
                        return t;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the TreeViewElement shown by SelectedNode, or null when there is no node or its
        /// Header is not a TreeViewElement.
        /// </summary>
        private TreeViewElement _selectedStoryboard()
        {
            if (this.SelectedNode == null)
                return null;

            if (this.SelectedNode.HasHeader == false)
                return null;

            if ((this.SelectedNode.Header is TreeViewElement) == false)
                return null;

            return this.SelectedNode.Header as TreeViewElement;
        }
    }
}
