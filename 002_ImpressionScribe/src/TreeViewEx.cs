/*
 * Shows a hierarchy of TreeViewStoryboard models in a WPF TreeView, where each model keeps its own
 * Parent link and an observable Children collection. Lookup by SBID and expand or collapse by ID
 * walk the model Children, while expansion capture, the expanded-node list and ID listing walk
 * realized TreeViewItem containers, so subtrees without generated containers are skipped there.
 * Moves and deletions first pass CanMoveNode or CanDeleteNode, which refuse in ReadOnly mode and
 * for root nodes, then edit Children and reassign Parent by hand. MoveNode copies the UI expansion
 * state into the models before editing and afterwards has top-level items re-announce ChildCount.
 */
using Impression.Editors.MapEditors;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe
{
	///<summary>
	/// TreeView of storyboards that supports moving, deleting, expanding and collapsing nodes
	/// </summary>
	public class TreeViewEx : TreeView
	{
		/// <summary>
		/// When true, CanMoveNode and CanDeleteNode return false, so MoveNode and DeleteNode change
		/// nothing.
		/// </summary>
		public bool ReadOnly { get; set; }
        public enum InsertMarkLocations
        {
            Invalid = -1,
            AboveNode = 0,
            BelowNode = 1,
            ChildNode = 2
        }

        /// <summary>
        /// Overriding DefaultStyleKey makes WPF look up a default style keyed to TreeViewEx instead
        /// of reusing the TreeView one.
        /// </summary>
        static TreeViewEx()
		{
			//override the style using metadata
			DefaultStyleKeyProperty.OverrideMetadata(typeof(TreeViewEx), new FrameworkPropertyMetadata(typeof(TreeViewEx)));
        }

		#region Class implementation
		/// <summary>
		/// Container stored by the SelectedNode setter; it is kept apart from TreeView.SelectedItem
		/// and changes only through that setter.
		/// </summary>
		private TreeViewItem _selectedNode;


        /// <summary>
        /// Finds the model by SBID, runs the caller's updater on it, then removes and re-inserts it
        /// at the same index so the bound collection raises remove and add notifications and its
        /// container is rebuilt. Returns false only when no node has that SBID; a root node is
        /// updated but not refreshed because it has no Parent collection.
        /// </summary>
        public bool UpdateStoryboardNode(string sbid, Action<TreeViewStoryboard> updater, bool forceRefresh = true)
        {
            TreeViewStoryboard storyboard = this.GetNodeByID(sbid);
            if (storyboard == null)
            {
                return false;
            }
            updater(storyboard); //Call the function 
            if (forceRefresh && storyboard.Parent != null)
            {
                int index = storyboard.Parent.Children.IndexOf(storyboard);
                if (index >= 0)
                {
                    // Remove and re-add the item to force UI refresh
                    storyboard.Parent.Children.RemoveAt(index);
                    storyboard.Parent.Children.Insert(index, storyboard);
                }
            }
            return true;
        }
        /// <summary>
        /// Returns the selected node. If the usercontrol has no root node, returns null.
        /// </summary>
        public TreeViewItem SelectedNode
		{
			get { return _selectedNode;}
			set 
			{
				_selectedNode = value;
				// Assigning null only clears the field; it does not deselect the previously
				// selected container.
				if (_selectedNode != null ) _selectedNode.SetValue(TreeViewItem.IsSelectedProperty, true);
			}
		}

		/// <summary>
		/// Returns the selected Storyboard.
		/// </summary>
		public TreeViewStoryboard SelectedStoryboard
		{
			// Returns null both when nothing is selected and when the selected item is not a
			// TreeViewStoryboard.
			get { return (this.SelectedItem == null) ? null : this.SelectedItem as TreeViewStoryboard; }
		}

		/// <summary>
		/// Returns a list of all nodes that are expanded
		/// </summary>
		public ReadOnlyCollection<TreeViewStoryboard> ExpandedNodes
		{
			get
			{
				List<TreeViewStoryboard> all = GetExpandedNodeList(this.Items);
				return new ReadOnlyCollection<TreeViewStoryboard>(all);
			}
		}

		/// <summary>
		/// Depth-first, parent before children; a node is listed only if its container is realized,
		/// has items and is expanded. Every item is cast to TreeViewStoryboard by the foreach, so
		/// any other item type throws.
		/// </summary>
		protected List<TreeViewStoryboard> GetExpandedNodeList(ItemCollection items)
		{
			List<TreeViewStoryboard> list = new List<TreeViewStoryboard>();
			foreach (TreeViewStoryboard stb in items)
			{
				TreeViewItem tviChild = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (tviChild != null)
				{
					if (tviChild.HasItems && tviChild.IsExpanded)
					{
						list.Add(stb);
					}
					list.AddRange(GetExpandedNodeList(tviChild.Items));
				}
			}
			return list;
		}

		public void ExpandAll()
		{
			foreach (TreeViewStoryboard stb in this.Items)
			{
				TreeViewItem root = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (root != null)
				{
					// Only top-level items are considered; ExpandSubtree opens descendants in the
					// UI, but IsExpanded is set only on the top-level model.
					if (root.HasItems && !root.IsExpanded)
					{
						stb.IsExpanded = true;
						root.ExpandSubtree();
					}
				}
			}
		}

		public void ExpandNodesByID(string[] ids)
		{
			if (ids == null || ids.Length == 0) return;
			// The ids are copied into a List for Contains, a linear search done once per visited
			// node.
			ExpandIDs(this.Items, new List<string>(ids));
		}

		/// <summary>
		/// Recursion follows the model Children rather than containers, so collapsed or unrealized
		/// nodes still get their IsExpanded flag; the container is updated only when it exists.
		/// </summary>
		protected void ExpandIDs(ItemCollection items, List<string> ids)
		{
			foreach (TreeViewStoryboard stb in items)
			{
				TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (ids.Contains(stb.SBID))
				{
					stb.IsExpanded = true;
					if (tvi != null) tvi.IsExpanded = true;
				}
				ExpandIDs(stb.Children, ids);
			}

		}

		/// <summary>
		/// Same walk as the ItemCollection overload, needed because Children is an
		/// ObservableCollection rather than an ItemCollection.
		/// </summary>
		protected void ExpandIDs(ObservableCollection<TreeViewStoryboard> items, List<string> ids)
		{
            foreach (TreeViewStoryboard stb in items)
            {
                TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
                if (ids.Contains(stb.SBID))
                {
                    stb.IsExpanded = true;
                    if (tvi != null) tvi.IsExpanded = true;
                }
                ExpandIDs(stb.Children, ids);
            }
        }

		public void CollapseAll()
		{
			foreach (TreeViewStoryboard stb in this.Items)
			{
				TreeViewItem root = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (root != null)
				{
					// Like ExpandAll, only top-level nodes are collapsed; descendants keep their
					// state.
					if (root.HasItems && root.IsExpanded)
					{
						stb.IsExpanded = false;
						root.IsExpanded = false;
					}
				}
			}
		}

		public void CollapseNodesByID(string[] ids)
		{
			if (ids == null || ids.Length == 0) return;
			CollapseIDs(this.Items, new List<string>(ids));
		}

		/// <summary>
		/// Mirrors ExpandIDs: model flags are cleared along the whole model tree, containers only
		/// where realized.
		/// </summary>
		protected void CollapseIDs(ItemCollection items, List<string> ids)
		{
			foreach (TreeViewStoryboard stb in items)
			{
				TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (ids.Contains(stb.SBID))
				{
					stb.IsExpanded = false;
					if (tvi != null) tvi.IsExpanded = false;
				}
                CollapseIDs(stb.Children, ids);
			}
		}

		protected void CollapseIDs(ObservableCollection<TreeViewStoryboard> items, List<string> ids)
		{
			foreach (TreeViewStoryboard stb in items)
			{
				TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (ids.Contains(stb.SBID))
				{
					stb.IsExpanded = false;
					if (tvi != null) tvi.IsExpanded = false;
				}
				CollapseIDs(stb.Children, ids);
			}
		}

		#region Searching
		public TreeViewStoryboard GetNodeByID(string id)
		{
			return GetNodeByID(this.Items, id);
		}

		/// <summary>
		/// Depth-first, parent before children, returning the first SBID match, so with duplicate
		/// IDs the earliest one in that order wins. Null, empty or whitespace ids return null at
		/// once.
		/// </summary>
		protected TreeViewStoryboard GetNodeByID(ItemCollection items, string id)
		{
			if (id == null || string.IsNullOrWhiteSpace(id)) return null;

			foreach (TreeViewStoryboard item in items)
			{
				if (item.SBID == id) return item;
				TreeViewStoryboard stb = GetNodeByID(item.Children, id);
				if (stb != null) return stb;
			}
			return null;
		}

		/// <summary>
		/// Reached only from the overload above, which has already rejected blank ids; an empty or
		/// null collection ends that branch with null.
		/// </summary>
		protected TreeViewStoryboard GetNodeByID(ObservableCollection<TreeViewStoryboard> nodes, string name)
		{
            if (nodes == null || nodes.Count == 0) return null;
            foreach (TreeViewStoryboard item in nodes)
            {
                if (item.SBID == name) return item;
                TreeViewStoryboard stb = GetNodeByID(item.Children, name);
                if (stb != null) return stb;
            }
            return null;
        }

		public string[] GetNodeIDs(bool includeBlank)
		{
			return GetNodeIDs(this.Items, includeBlank);
		}

		/// <summary>
		/// Collects IDs parent-first, descending through realized containers only. Example: root
		/// "A" with children "" and "B" gives ["A","B"] with includeBlank false and ["A","","B"]
		/// with it true.
		/// </summary>
		public string[] GetNodeIDs(ItemCollection items, bool includeBlank)
		{
			ArrayList list = new ArrayList();
			foreach (TreeViewStoryboard stb in items)
			{
				if (!String.IsNullOrEmpty(stb.SBID) || includeBlank) list.Add(stb.SBID);
				TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (tvi != null) list.AddRange(GetNodeIDs(tvi.Items, includeBlank));
			}
			return (string[])list.ToArray(typeof(string));
		}

		public string[] GetNodeIDs(ReadOnlyCollection<TreeViewStoryboard> items, bool includeBlank)
		{
			ArrayList list = new ArrayList();
			foreach (TreeViewStoryboard stb in items)
			{
				if (!String.IsNullOrEmpty(stb.SBID) || includeBlank) list.Add(stb.SBID);
				TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (tvi != null) list.AddRange(GetNodeIDs(tvi.Items, includeBlank));
			}
			return (string[])list.ToArray(typeof(string));
		}

		public string[] GetNodeIDs(List<TreeViewStoryboard> items, bool includeBlank)
		{
			ArrayList list = new ArrayList();
			foreach (TreeViewStoryboard stb in items)
			{
				if (!String.IsNullOrEmpty(stb.SBID) || includeBlank) list.Add(stb.SBID);
				TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
				if (tvi != null) list.AddRange(GetNodeIDs(tvi.Items, includeBlank));
			}
			return (string[])list.ToArray(typeof(string));
		}



		/// <summary>
		/// Same traversal as GetNodeIDs but returns the ArrayList itself; a null collection yields
		/// an empty list.
		/// </summary>
		protected ArrayList GetItemIDList(ItemCollection items, bool includeBlank)
		{
			ArrayList list = new ArrayList();
			if (items != null)
			{
				foreach (TreeViewStoryboard stb in items)
				{
					if (!String.IsNullOrEmpty(stb.SBID) || includeBlank) list.Add(stb.SBID);
					TreeViewItem tvi = this.ContainerFromItem(this.ItemContainerGenerator, stb);
					if (tvi != null) list.AddRange(GetItemIDList(tvi.Items, includeBlank));
				}
			}
			return list;
		}
		/// <summary>
		/// Indicates whether a given item is present in the tree.
		/// </summary>
		/// <param name="item">Item to search for.</param>
		public bool ContainsNode(TreeViewStoryboard item)
		{
			if (item == null) return false;
			return ContainsNode(this.Items, item);
		}

		/// <summary>
		/// Tests membership level by level with ItemCollection.Contains, descending only into nodes
		/// that have children and a realized container.
		/// </summary>
		public bool ContainsNode(ItemCollection items, TreeViewStoryboard item)
		{
			if (items == null) return false;
			if (items.Contains(item)) return true;
			foreach (TreeViewStoryboard stb in items)
			{
				if (stb.Children.Count > 0)
				{
					TreeViewItem tviParent = this.ContainerFromItem(this.ItemContainerGenerator, stb);
					if (tviParent != null && ContainsNode(tviParent.Items, item)) return true;
				}
			}
			return false;
		}
		#endregion

		#region Node Movement
		public bool CanMoveNode(MoveTypes moveType)
		{
			return CanMoveNode(this.SelectedItem as TreeViewStoryboard, moveType);
		}

		public bool CanMoveNode(TreeViewItem item, MoveTypes moveType)
		{
			if (item == null) return false;
			if (!item.HasHeader) return false;
			if (!(item.Header is TreeViewStoryboard)) return false;
			return CanMoveNode((TreeViewStoryboard)item.Header, moveType);
		}

		/// <summary>
		/// Root nodes (Parent null) never move. Each case checks that the node MoveNode would use
		/// as a target exists, so MoveNode can use it without null checks.
		/// </summary>
		public bool CanMoveNode(TreeViewStoryboard node, MoveTypes moveType)
		{
			if (this.ReadOnly) return false;
			if (node == null) return false;
			if (node.Parent == null) return false; //node is root
			switch (moveType)
			{
				case MoveTypes.Up:
					TreeViewStoryboard stbParent = node.Parent;
					// A first child can still move up when its parent has a previous sibling.
					// Example: node at index 0 under P, with P at index 2 under G, gives 2 - 1 =
					// 1, so the move is allowed; if P has no parent the -1 makes the check fail.
					if (((stbParent.Children.IndexOf(node) - 1) < 0))
					{
						if (((stbParent.Parent == null ? -1 : stbParent.Parent.Children.IndexOf(stbParent)) - 1) < 0)
							return false; // not possible!
					}
					return true;

				case MoveTypes.Down:
					if (node.NextItem != null) return true; //items below in the same collection
					// A last child can move down only into its parent's next sibling, and that
					// parent must not be a root.
					if ((node.Parent.NextItem != null) && (node.Parent.Parent != null)) return true;
					return false;

				case MoveTypes.Indent:
					return node.PrevItem != null;

				case MoveTypes.Outdent:
					return node.Parent.Parent != null;

				case MoveTypes.NextRoot:
					// True only when the top ancestor's NextItem is non-null, which NextItem
					// allows only for a node that has a Parent.
					return node.Parent != null && GetTopAncestor(node).NextItem != null; // Ensure there's a next root

				case MoveTypes.PreviousRoot:
					return node.Parent != null && GetTopAncestor(node).PrevItem != null; // Ensure there's a previous root

				default:
					return false;
			}
		}

		/// <summary>
		/// Climbs Parent links to the node whose Parent is null; a null input returns null.
		/// </summary>
		public TreeViewStoryboard GetTopAncestor(TreeViewStoryboard node)
		{
			while (node != null)
			{
				if (node.Parent == null) break;
				node = node.Parent;
			}
			return node;
		}


		public bool MoveNode(MoveTypes moveType)
		{
			return MoveNode(this.SelectedItem as TreeViewStoryboard, moveType);
		}
		/// <summary>
		/// Moves a node within the tree.
		/// Not recursive, works for every noncyclic treeview.
		/// </summary>
		/// <param name="movementType">Moving type: up, down, indent, outdent, next root or previous root</param>
		/// <returns>returns true if moving is succesful</returns>
		public bool MoveNode(TreeViewStoryboard node, MoveTypes movementType)
		{
			TreeViewStoryboard targetNode = null;
			if (!CanMoveNode(node, movementType)) return false;

			// Capture expansion state of everything below
			CaptureExpansionState();

			switch (movementType)
			{
				case MoveTypes.Up:
					// If the node has a previous item in the same container
					if (node.PrevItem != null)
					{
						// Move within same parent container
						targetNode = node.PrevItem;
						node.Parent.Children.Remove(node);
						// Removing first shifts indices, so inserting at the target's index puts
						// the node just before it. Example: [A,B,C] moving C up gives [A,B], B at
						// 1, result [A,C,B].
						targetNode.Parent.Children.Insert(targetNode.Parent.Children.IndexOf(targetNode), node);
					}
					else
					{
						// The node is first in its container - move to be last child of previous parent's sibling
						targetNode = node.Parent.PrevItem;
						node.Parent.Children.Remove(node);
						// The node becomes the last child of its parent's previous sibling.
						targetNode.Children.Add(node);
						node.Parent = targetNode;
					}
					break;
                    
				case MoveTypes.Down:
					// If the node has a next item in the same container
					if (node.NextItem != null)
					{
						// Move within same parent container, to be the node after 'next'
						targetNode = node.NextItem;
						node.Parent.Children.Remove(node);
						// Inserting one past the target's index after removal puts the node just
						// after it. Example: [A,B,C] moving A down gives [B,C], B at 0, insert at
						// 1, result [B,A,C].
						targetNode.Parent.Children.Insert(targetNode.Parent.Children.IndexOf(targetNode) + 1, node);
					}
					else
					{
						// The node is last in its container - move to be first child of next parent's sibling
						targetNode = node.Parent.NextItem;
						node.Parent.Children.Remove(node);
						targetNode.Children.Insert(0, node); //add at index 0, before any other sibling
						node.Parent = targetNode;
					}
					break;

				case MoveTypes.Indent:
					targetNode = node.PrevItem;
					node.Parent.Children.Remove(node);
					// Indent makes the node the last child of its previous sibling.
					targetNode.Children.Add(node); //add to parent (target node) at the end of the list
					node.Parent = targetNode;
					break;

				case MoveTypes.Outdent:
					targetNode = node.Parent;
					node.Parent.Children.Remove(node);
					// Outdent places the node right after its former parent. Example: G:[P,Q] with
					// P:[X] becomes G:[P,X,Q].
					targetNode.Parent.Children.Insert(targetNode.Parent.Children.IndexOf(targetNode) + 1, node);
					node.Parent = targetNode.Parent;
					break;

				case MoveTypes.NextRoot:
					targetNode = GetTopAncestor(node).NextItem;
					node.Parent.Children.Remove(node);
					targetNode.Children.Insert(0, node); // insert at top of node
					node.Parent = targetNode;
					break;

				case MoveTypes.PreviousRoot:
					targetNode = GetTopAncestor(node).PrevItem;
					node.Parent.Children.Remove(node);
					targetNode.Children.Add(node);
					node.Parent = targetNode;
					break;

				default:
					return false;
			}
			AfterMoveActions(node.PrevItem);
			return true;
		}


		/// <summary>
		/// Captures expansion state again, then raises ChildCount change notices on top-level
		/// ItemsSource items only, since their count covers every descendant. Nothing is refreshed
		/// when ItemsSource is null.
		/// </summary>
		public void AfterMoveActions(TreeViewStoryboard node)
		{
            // Ensure expand state is captured
            CaptureExpansionState();
			if (this.ItemsSource != null)
			{
                //Quick and dirty refresh to update counts
				foreach (var stb in this.ItemsSource)
				{
					((TreeViewStoryboard)stb).UpdateCount();
				}
            }
        }

		/// <summary>
		/// For each node in Items, set its IsExpanded property to match the UI state
		/// </summary>
		public void CaptureExpansionState()
		{
			CaptureExpansionState(this.Items);
		}

		/// <summary>
		/// Copies each realized container's IsExpanded into its model, recursing through container
		/// items; nodes without a container keep their current flag.
		/// </summary>
		private void CaptureExpansionState(ItemCollection items)
		{
			foreach (TreeViewStoryboard stb in items)
			{
				var tvi = ContainerFromItem(this.ItemContainerGenerator, stb);
				if (tvi != null)
				{
					stb.IsExpanded = tvi.IsExpanded;
					CaptureExpansionState(tvi.Items);
				}
			}
		}
		#endregion

		#region Node Deletion
		public bool CanDeleteNode()
		{
			return this.CanDeleteNode(this.SelectedItem as TreeViewStoryboard);
		}

		public bool CanDeleteNode(TreeViewStoryboard node)
		{
			if (this.ReadOnly) return false;
			if (node == null) return false;
			if (node.Parent == null) return false; // can't delete root
			return true;
		}

		public void DeleteNode(bool deleteChildren)
		{
			DeleteNode(this.SelectedItem as TreeViewStoryboard, deleteChildren);
		}

		public void DeleteNode(TreeViewStoryboard node, bool deleteChildren)
		{
			if (!CanDeleteNode(node)) return;

			var selectedNode = this.SelectedItem as TreeViewStoryboard;

			TreeViewStoryboard targetNode = null;
			// The replacement selection is the next sibling, else the previous sibling, else the
			// parent, unless children are kept.
			if (deleteChildren || node.Children.Count == 0)
			{
				if (node.NextItem != null) targetNode = node.NextItem;
				else if (node.PrevItem != null) targetNode = node.PrevItem;
				else targetNode = node.Parent;
			}
			else
			{
				// Kept children are lifted into the node's parent in front of the node. Example:
				// P:[N,Z] with N:[a,b] gives [a,N,Z], then [a,b,N,Z], and after removal [a,b,Z],
				// with a selected.
				targetNode = node.Children[0];
				while (node.Children.Count > 0)
				{
					TreeViewStoryboard child = node.Children[0];
					// Remove looks up the child's current Parent, so it must run before Parent is
					// reassigned.
					child.Remove();
					child.Parent = node.Parent;
					node.Parent.Children.Insert(node.Parent.Children.IndexOf(node), child);
				}
			}

			node.Remove();

			// We deleted the selected item and selected the next item instead
			if (this.SelectedItem == null)
			{
				// The removed item was selected, so the chosen replacement's container is selected
				// instead.
				ContainerFromItem(targetNode).IsSelected = true;
			}
			else
			{
				// If the event handlers didn't already cause a new node to be selected, select it now.
				if ((object)this.SelectedNode != selectedNode)
				{
					ContainerFromItem(targetNode).IsSelected = true;
				}
			}
		}
		#endregion


		/// <summary>
		/// Searches for the specified object and returns the Node corresponding to the object.
		/// </summary>
		/// <param name="item">Node with data, e.g. a TreeViewStoryboard</param>
		/// <returns></returns>
		public TreeViewItem ContainerFromItem(TreeViewStoryboard item)
		{
			if (item == null) return null;
			ItemContainerGenerator itemcontainergenerator = this.ItemContainerGenerator;
			TreeViewItem temp = (TreeViewItem)itemcontainergenerator.ContainerFromItem(item);
			if (temp != null) return temp;
			foreach (object curChildItem in itemcontainergenerator.Items)
			{
				TreeViewItem root = itemcontainergenerator.ContainerFromItem(curChildItem) as TreeViewItem;
				if (root != null)
				{
					temp = root.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
					if (temp != null) return temp;
					temp = ContainerFromItem(root.ItemContainerGenerator, item);
					if (temp != null) return temp;
				}
			}
			return null;
		}
		
		/// <summary>
		/// Returns the SelectedNode header when it is a TreeViewStoryboard, otherwise null.
		/// </summary>
		private TreeViewStoryboard _selectedStoryboard()
		{
			TreeViewStoryboard stb;

			if (this.SelectedNode == null)
				return null;

			if (!this.SelectedNode.HasHeader)
				return null;

			if (!(SelectedNode.Header is TreeViewStoryboard))
				return null;

			stb = (TreeViewStoryboard)SelectedNode.Header;
			return stb;
		}

		/// <summary>
		/// Same search as the public ContainerFromItem but starting from the given generator, used
		/// for recursion into nested levels.
		/// </summary>
		private TreeViewItem ContainerFromItem(ItemContainerGenerator containerGenerator, TreeViewStoryboard item)
		{
			TreeViewItem containerForNode = (TreeViewItem)containerGenerator.ContainerFromItem(item);
			if (containerForNode != null) return containerForNode;
			foreach (object childItem in containerGenerator.Items)
			{
				TreeViewItem rootNode = containerGenerator.ContainerFromItem(childItem) as TreeViewItem;
				if (rootNode != null)
				{
					containerForNode = rootNode.ItemContainerGenerator.ContainerFromItem(item) as TreeViewItem;
					if (containerForNode != null) return containerForNode;
					containerForNode = ContainerFromItem(rootNode.ItemContainerGenerator, item);
					if (containerForNode != null) return containerForNode;
				}
			}
			return null;
		}

	}
}
#endregion
