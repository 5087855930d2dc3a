/*
 * Batch tree edits for a multi-selection of storyboard nodes: moving up or down, indenting,
 * outdenting, deleting, and dropping after a drag. Most operations first reduce the selection to
 * its topmost selected nodes, so a node travels with its selected ancestor instead of moving on
 * its own. Moves then work on each parent's group of selected children, in the parent's child
 * order.
 */
using Impression.Editors.MapEditors; using System; using System.Collections.Generic; using System.Linq; namespace ImpressionScribe { internal static class LessonMapBatchOperations {
/// <summary>
/// Drops nulls, duplicates and parentless nodes, then any node with a selected ancestor; selecting
/// A and its child A1 gives just A.
/// </summary>
internal static List<TreeViewStoryboard> Roots(IEnumerable<TreeViewStoryboard> selection) { var roots=selection.Where(n=>n!=null && n.Parent!=null).Distinct().ToList(); var set=new HashSet<TreeViewStoryboard>(roots); return roots.Where(n=>!Ancestors(n).Any(set.Contains)).ToList(); }
static IEnumerable<TreeViewStoryboard> Ancestors(TreeViewStoryboard node){ var p=node.Parent; while(p!=null){yield return p;p=p.Parent;} }
/// <summary>
/// Every parent group must allow the move. Up and Indent need a sibling before the first selected
/// child, Down needs one after the last, and Outdent needs a grandparent; any other move type is
/// refused.
/// </summary>
internal static bool CanMove(IEnumerable<TreeViewStoryboard> selection, MoveTypes type) { var roots=Roots(selection); if(roots.Count==0) return false; var set=new HashSet<TreeViewStoryboard>(roots); foreach(var g in roots.GroupBy(n=>n.Parent)){ var parent=g.Key; var nodes=parent.Children.ToList().Where(set.Contains).ToList(); if(type==MoveTypes.Outdent){ if(parent.Parent==null) return false; } else if(type==MoveTypes.Up||type==MoveTypes.Indent){ if(nodes[0].PrevItem==null) return false; } else if(type==MoveTypes.Down){ if(nodes[nodes.Count-1].NextItem==null) return false; } else return false; } return true; }
/// <summary>
/// Groups are processed deepest first. Up walks the nodes forward and Down walks them backward, so
/// adjacent selected nodes keep their order: with children a, b, c and b, c moved up, the result is
/// b, c, a. Indent appends the nodes to the previous sibling and expands it; Outdent inserts them
/// right after their parent, in order.
/// </summary>
internal static bool Move(IEnumerable<TreeViewStoryboard> selection, MoveTypes type) { var roots=Roots(selection); if(!CanMove(roots,type)) return false; foreach(var groups in roots.GroupBy(n=>n.Parent).Select(g=>g.ToList()).ToList().OrderByDescending(g=>Ancestors(g[0]).Count())){ var parent=groups[0].Parent; var nodes=parent.Children.ToList().Where(groups.Contains).ToList(); if(type==MoveTypes.Up)foreach(var n in nodes){int i=parent.Children.IndexOf(n);parent.Children.Move(i,i-1);} else if(type==MoveTypes.Down)foreach(var n in nodes.AsEnumerable().Reverse()){int i=parent.Children.IndexOf(n);parent.Children.Move(i,i+1);} else if(type==MoveTypes.Indent){var target=nodes[0].PrevItem; foreach(var n in nodes){parent.Children.Remove(n);target.Children.Add(n);n.Parent=target;} target.IsExpanded=true;} else if(type==MoveTypes.Outdent){var target=parent.Parent; int index=target.Children.IndexOf(parent)+1; foreach(var n in nodes){parent.Children.Remove(n);target.Children.Insert(index++,n);n.Parent=target;}} } return true; }
/// <summary>
/// Nodes are removed deepest first. When children are kept, each removed node's children take its
/// place in their original order.
/// </summary>
internal static void Delete(IEnumerable<TreeViewStoryboard> selection,bool includeChildren) { foreach(var node in (includeChildren?Roots(selection):selection.Where(n=>n!=null && n.Parent!=null).Distinct().ToList()).OrderByDescending(n=>Ancestors(n).Count()).ToList()){ var parent=node.Parent;int i=parent.Children.IndexOf(node);parent.Children.Remove(node); if(!includeChildren) foreach(var child in node.Children.ToList()){node.Children.Remove(child);parent.Children.Insert(i++,child);child.Parent=parent;} } }
/// <summary>
/// Refuses drops onto a selected node or any of its descendants, and drops above a parentless
/// target.
/// </summary>
internal static bool CanDrop(IEnumerable<TreeViewStoryboard> selection,TreeViewStoryboard target,TreeViewEx.InsertMarkLocations location){ var nodes=Roots(selection);return nodes.Count!=0&&target!=null&&location!=TreeViewEx.InsertMarkLocations.Invalid&&(location!=TreeViewEx.InsertMarkLocations.AboveNode||target.Parent!=null)&&!nodes.Any(n=>n==target||Ancestors(target).Contains(n)); }
/// <summary>
/// Nodes are detached before the index is computed, so the index reflects the target's position
/// after removal. Child drops, and drops on a parentless target, insert at the start of the
/// target's children.
/// </summary>
internal static void Drop(IEnumerable<TreeViewStoryboard> selection,TreeViewStoryboard target,TreeViewEx.InsertMarkLocations location){ var nodes=Roots(selection);if(!CanDrop(nodes,target,location))return;var parent=location==TreeViewEx.InsertMarkLocations.ChildNode||target.Parent==null?target:target.Parent;foreach(var n in nodes)n.Parent.Children.Remove(n);int index=location==TreeViewEx.InsertMarkLocations.ChildNode||target.Parent==null?0:parent.Children.IndexOf(target)+(location==TreeViewEx.InsertMarkLocations.BelowNode?1:0);foreach(var n in nodes){parent.Children.Insert(index++,n);n.Parent=parent;}parent.IsExpanded=true; }
} }
