/*
 * Hosts a tree editor for a nested layout of rows, columns and other document elements, where
 * columns may sit only inside rows and other elements only at the top level or inside columns.
 * Public methods select, delete and move items by ID through the _tvw tree. Drag and drop is
 * spread over several handlers: MouseMove starts DoDragDrop, DragOver draws an adorner at the drop
 * spot, and Drop records the target in _target. After DoDragDrop returns, MouseMove calls
 * MoveStoryboard, which rearranges both the tree collections and the document containers. A
 * context menu copies an element by reference and pastes deep clones built with a JSON round trip.
 * After each move or paste, RefreshTreeView reinserts a neighbour so its lines redraw, reselects
 * the item and raises ElementMoveComplete.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Media.Imaging;
using System.Windows.Threading;
using Newtonsoft.Json;

namespace ReportGenerator
{
    /// <summary>
    /// Interaction logic for LayoutMapEditor.xaml
    /// </summary>
    public partial class LayoutMapEditor : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Top-level elements. An element with a null Parent lives here rather than in a parent's
        /// Children, and most insert, remove and rollback code branches on that difference.
        /// </summary>
        private ObservableCollection<TreeViewElement> _layoutSequenceData = new ObservableCollection<TreeViewElement>();
        /// <summary>
        /// Hover timer used during a drag: when the pointer enters a collapsed item, the item
        /// expands after 1200 ms. _expandTickHandler holds the single handler currently attached,
        /// so it can be detached before a new one is added.
        /// </summary>
        private DispatcherTimer _expandTimer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(1200) };
        private EventHandler _expandTickHandler;
        private DispatcherTimer _treeviewLoadedDelay = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(500) };
        /// <summary>
        /// An X of int.MinValue means no press is recorded. MouseMove starts a drag only when X is
        /// above that value, so losing focus or releasing the button cancels a pending drag.
        /// </summary>
        private Point _lastMouseDown = new Point(int.MinValue, int.MinValue);
        /// <summary>
        /// Preview that tvw_GiveFeedback renders into the cursor. It is rebuilt only when the
        /// dragged item's ID changes, and Drop sets it back to null.
        /// </summary>
        private DragPreview _dragPreview;
        /// <summary>
        /// Holds a reference, not a copy. Cloning happens at paste time, so changes made to the
        /// source between Copy and Paste show up in the pasted clone.
        /// </summary>
        private TreeViewElement _copiedElement;
        /// <summary>
        /// Element being dragged. MouseMove sets it, DragOver reads it to check and mark targets,
        /// and Drop reads it to decide whether to record a target.
        /// </summary>
        private TreeViewElement draggedItem;
        /// <summary>
        /// Drop target and insert location. TreeView_Drop writes it and MouseMove reads it after
        /// DoDragDrop returns; while it is null, no move is made.
        /// </summary>
        private Tuple<TreeViewElement, TreeViewEx.InsertMarkLocations> _target;
        /// <summary>
        /// The adorner currently shown. DragOver, DragLeave and Drop remove it from the layer
        /// before anything else is drawn.
        /// </summary>
        private TreeViewAdorner _adorner;

        public event SelectionChangedEventHandler SelectionChanged;
        /// <summary>
        /// Raised by RefreshTreeView at the end of each successful move or paste.
        /// </summary>
        public event LayoutMapChangedEventHandler ElementMoveComplete;

        private delegate void NoArgDelegate();

        public LayoutMapEditor()
        {
            InitializeComponent();

            // The control is its own DataContext, so bindings declared in the control resolve
            // against properties such as LayoutSequence.
            DataContext = this;
        }

        public ObservableCollection<TreeViewElement> LayoutSequence
        {
            get { return _layoutSequenceData; }
            // Replacing the whole collection raises PropertyChanged so bound views pick up the new
            // instance.
            set
            {
                _layoutSequenceData = value;
                NotifyPropertyChanged("LayoutSequence");
            }
        }

        public new event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
                PropertyChanged(this, new PropertyChangedEventArgs(info));
        }

        public string SelectedItem
        {
            get
            {
                // Returns an empty string, not null, when nothing is selected.
                if (_tvw.SelectedElement != null)
                {
                    return _tvw.SelectedElement.ID;
                }

                return "";
            }
            set
            {
                // When GetNodeByID returns null, the first top-level item is selected instead. If
                // the tree is empty, the selection is left as it was.
                TreeViewElement map = _tvw.GetNodeByID(value);

                if (map == null)
                {
                    if (_tvw.Items.Count > 0)
                        _tvw.SelectedNode = _tvw.ContainerFromItem(_tvw.Items[0] as TreeViewElement);
                }
                else
                    _tvw.SelectedNode = _tvw.ContainerFromItem(map);

                // The null check skips scrolling when no container was found for the chosen item.
                if (_tvw.SelectedNode != null)
                    _tvw.SelectedNode.BringIntoView();

                NotifyPropertyChanged("SelectedItem");
            }
        }

        public TreeViewElement SelectedElement
        {
            get { return _tvw.SelectedElement; }
        }

        public void ExpandAll()
        {
            _tvw.ExpandAll();
        }

        public void CollapseAll()
        {
            _tvw.CollapseAll();
        }

        public void CheckAll()
        {
        }

        public void UncheckAll()
        {
        }

        public void DeselectAll()
        {
            // With nothing selected there is nothing to clear.
            if (_tvw.SelectedItem == null)
                return;

            if (_tvw.SelectedItem is TreeViewItem)
            {
                (_tvw.SelectedItem as TreeViewItem).IsSelected = false;
                return;
            }

            //this is a hack to deselect the child treeviewItem
            TreeViewItem treeViewItem = _tvw.ItemContainerGenerator.ContainerFromIndex(0) as TreeViewItem;
            // Selecting the first top-level container and then clearing it moves the selection
            // onto that container and then turns it off.
            if (treeViewItem != null)
            {
                treeViewItem.IsSelected = true;
                treeViewItem.IsSelected = false;
            }
        }

        public bool DeleteItem()
        {
            // Deleting needs a selection; the ID overload below does the work.
            if (SelectedElement == null)
                return false;

            return DeleteItem(SelectedElement.ID);
        }

        public bool DeleteItem(string id)
        {
            // CanDeleteItem is checked first, so a refused delete never reaches the tree.
            if (CanDeleteItem(id) == false)
            {
                return false;
            }

            try
            {
                // The ID is captured before deletion so the check below can tell whether deleting
                // moved the selection to another node.
                string selectedID = _tvw.SelectedElement?.ID;
                TreeViewElement map = _tvw.GetNodeByID(id);

                _tvw.DeleteNode(map, true);

                //fire selection changed event manually because treeview does not fire it if selection is already in effect
                //but this deletion resulted in the selection moving. so the treeview selection did change
                if (_tvw.SelectedElement != null)
                    if (_tvw.SelectedElement.ID != selectedID)
                        if (SelectionChanged != null)
                            SelectionChanged(this, new RoutedPropertyChangedEventArgs<object>(map, _tvw.SelectedElement));

                return true;
            }
            catch (Exception ex)
            {
                // Any exception from the tree is written to the console and turned into a false
                // result.
                Console.WriteLine(ex.ToString());
                return false;
            }
        }

        public bool CanMoveItem(MoveTypes moveType)
        {
            // Both CanMoveItem overloads defer to _tvw.CanMoveNode, one with the current selection
            // and one with the node looked up by ID.
            return _tvw.CanMoveNode(moveType);
        }

        public bool CanMoveItem(string ID, MoveTypes moveType)
        {
            return _tvw.CanMoveNode(_tvw.GetNodeByID(ID), moveType);
        }

        public bool CanDeleteItem()
        {
            if (SelectedElement == null)
                return false;

            return CanDeleteItem(SelectedElement.ID);
        }

        public bool CanDeleteItem(string sbid)
        {
            // Looks the node up by ID and lets _tvw decide; DeleteItem uses this as its guard.
            return _tvw.CanDeleteNode(_tvw.GetNodeByID(sbid));
        }

        public bool MoveItem(MoveTypes moveType)
        {
            // Requires a selection: SelectedElement is dereferenced without a null check.
            return MoveItem(SelectedElement.ID, moveType);
        }

        public bool MoveItem(TreeViewElement element, MoveTypes moveType)
        {
            return MoveItem(element.ID, moveType);
        }

        public bool MoveItem(string elementID, MoveTypes moveType)
        {
            // Disabling the tree blocks input to it until the worker below completes, or until the
            // failed path re-enables it.
            _tvw.IsEnabled = false;
            TreeViewElement element = _tvw.GetNodeByID(elementID);

            // The worker is only started when MoveNode succeeds. When the move fails, the method
            // enables _tvw again and returns false.
            if (_tvw.MoveNode(element, moveType))
            {
                // The worker only waits 100 ms on a background thread and passes the move type
                // back. Its completion handler re-enables _tvw, so after a successful move the
                // tree stays disabled for at least that pause.
                using (BackgroundWorker worker = new BackgroundWorker())
                {
                    worker.DoWork += OnMapChanged;
                    worker.RunWorkerCompleted += OnMapChangedWorkerComplete;
                    object[] argument = new object[] { moveType };
                    worker.RunWorkerAsync(argument); //probably needed to throttle user spamming the buttons too quickly, it can cause an exception
                }

                // Reselects the moved element's container. RefreshTreeView then redraws its
                // neighbour and raises ElementMoveComplete.
                _tvw.SelectedNode = _tvw.ContainerFromItem(element);
                RefreshTreeView(element);

                return true;
            }
            _tvw.IsEnabled = true;
            return false;

        }

        private void OnMapChangedWorkerComplete(object sender, RunWorkerCompletedEventArgs e)
        {
            // Runs after OnMapChanged finishes. Re-enabling here ends the pause that MoveItem
            // started.
            _tvw.IsEnabled = true;
            MoveTypes moveType = (MoveTypes)Enum.Parse(typeof(MoveTypes), e.Result.ToString());
        }

        private void OnMapChanged(object sender, DoWorkEventArgs e)
        {
            // Runs on a worker thread, so it touches no UI objects. It only delays and echoes the
            // move type back as the result.
            Thread.Sleep(100);

            MoveTypes moveType = (MoveTypes)((object[])e.Argument)[0];
            e.Result = moveType;
        }

        private void _tvw_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Forwards the tree's own selection changes to subscribers of this control.
            if (SelectionChanged != null)
                SelectionChanged(this, e);
        }

        private void _tvw_LostFocus(object sender, RoutedEventArgs e)
        {
            // Clearing the press point on focus loss keeps a later mouse move from starting a drag
            // from a stale press.
            _lastMouseDown = new Point(int.MinValue, int.MinValue);
        }

        /// <summary>
        /// Avoid double-clicking from starting a drag operation
        /// </summary>
        private void TreeView_PreviewMouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Recorded in _tvw coordinates so MouseMove can measure distance in the same frame.
            _lastMouseDown = e.GetPosition(_tvw);
        }

        private void TreeView_PreviewMouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Releasing the button resets the sentinel, so moving without a new press cannot start
            // a drag.
            _lastMouseDown = new Point(int.MinValue, int.MinValue);
        }

        private void TreeView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Acts only when the sender is a TreeViewItem. The item is selected before the menu is
            // built, so the enabled states are computed for the item that was clicked.
            var treeViewItem = sender as TreeViewItem;
            if (treeViewItem != null)
            {
                treeViewItem.Focus();
                treeViewItem.IsSelected = true;

                // Create and assign context menu
                treeViewItem.ContextMenu = CreateTreeItemContextMenu();
            }


        }

        /// <summary>
        /// Built fresh on each right-click, so the enabled flags reflect the selection and copied
        /// element at that moment.
        /// </summary>
        private ContextMenu CreateTreeItemContextMenu()
        {
            ContextMenu contextMenu = new ContextMenu();

            // Copy
            MenuItem copyMenuItem = new MenuItem { Header = "Copy" };
            copyMenuItem.IsEnabled = SelectedElement != null;
            // The lambdas call methods that each check their own conditions again, so a stale menu
            // cannot paste into an invalid place.
            copyMenuItem.Click += (sender, e) => CopySelectedElement();
            contextMenu.Items.Add(copyMenuItem);

            contextMenu.Items.Add(new Separator());

            // Paste As Sibling
            MenuItem pasteAsSiblingMenuItem = new MenuItem { Header = "Paste as Sibling" };
            pasteAsSiblingMenuItem.IsEnabled = CanPasteCopiedElementAsSibling();
            pasteAsSiblingMenuItem.Click += (sender, e) => PasteCopiedElementAsSibling();
            contextMenu.Items.Add(pasteAsSiblingMenuItem);

            // Paste As Child
            MenuItem pasteAsChildMenuItem = new MenuItem { Header = "Paste as Child" };
            pasteAsChildMenuItem.IsEnabled = CanPasteCopiedElementAsChild();
            pasteAsChildMenuItem.Click += (sender, e) => PasteCopiedElementAsChild();
            contextMenu.Items.Add(pasteAsChildMenuItem);

            return contextMenu;
        }

        private void CopySelectedElement()
        {
            if (SelectedElement == null)
                return;

            _copiedElement = SelectedElement;
        }

        private bool CanPasteCopiedElementAsSibling()
        {
            if (_copiedElement == null)
                return false;

            if (SelectedElement == null)
                return false;

            // A sibling shares the selected element's parent. A null parent stands for the top
            // level, which CanContainElement treats separately.
            return CanContainElement(SelectedElement.Parent, _copiedElement);
        }

        private bool CanPasteCopiedElementAsChild()
        {
            if (_copiedElement == null)
                return false;

            if (SelectedElement == null)
                return false;

            // A pasted child goes under the selected element itself, so the selection is the
            // container being tested.
            return CanContainElement(SelectedElement, _copiedElement);
        }

        /// <summary>
        /// Nesting rule for paste. The top level accepts anything except a column, a column fits
        /// only in a row, and every other element fits only in a column. For example, pasting a
        /// column under a row gives true, and a row under a row gives false.
        /// </summary>
        private bool CanContainElement(TreeViewElement parent, TreeViewElement child)
        {
            if (child == null)
                return false;

            if(parent == null)
                return !(child.DocumentElement is ColumnElement);

            if (child.DocumentElement is ColumnElement)
                return parent.DocumentElement is RowElement;
            else
                return parent.DocumentElement is ColumnElement;
        }

        private void PasteCopiedElementAsSibling()
        {
            if (CanPasteCopiedElementAsSibling() == false)
                return;

            // The clone is given the selected element's parent up front, so its Parent matches
            // where it is inserted below.
            TreeViewElement newElement = CloneTreeElement(_copiedElement, SelectedElement.Parent);

            if (SelectedElement.Parent == null)
            {
                // Top-level siblings live in LayoutSequence. The copy goes just after the selected
                // element: a selection at index 2 puts the copy at index 3.
                int index = LayoutSequence.IndexOf(SelectedElement);
                LayoutSequence.Insert(index + 1, newElement);
            }
            else
            {
                int index = SelectedElement.Parent.Children.IndexOf(SelectedElement);
                SelectedElement.Parent.Children.Insert(index + 1, newElement);
            }

            RefreshTreeView(newElement);
        }

        private void PasteCopiedElementAsChild()
        {
            if (CanPasteCopiedElementAsChild() == false)
                return;

            TreeViewElement newElement = CloneTreeElement(_copiedElement, SelectedElement);
            // A pasted child is inserted first in the selected element's Children.
            SelectedElement.Children.Insert(0, newElement);

            RefreshTreeView(newElement);
        }

        private TreeViewElement CloneTreeElement(TreeViewElement source, TreeViewElement parent)
        {
            // Clones the document element first, then mirrors the tree beneath it recursively.
            iDocumentElement documentElement = CloneDocumentElement(source.DocumentElement);
            var element = new TreeViewElement(documentElement, parent, "");

            iDocumentContainer container = documentElement as iDocumentContainer;
            if (container != null)
            {
                // Whatever child documents the JSON clone brought along are cleared. The container
                // is then rebuilt from the cloned tree children, so it holds the same objects as
                // the new TreeViewElements, in the same order.
                container.Children.Clear();

                foreach (TreeViewElement child in source.Children)
                {
                    TreeViewElement newElement = CloneTreeElement(child, element);
                    element.Children.Add(newElement);
                    container.Children.Add(newElement.DocumentElement);
                }
            }

            return element;
        }

        private iDocumentElement CloneDocumentElement(iDocumentElement documentElement)
        {
            // TypeNameHandling.All writes type names into the JSON so derived element types
            // survive the round trip. ObjectCreationHandling.Replace replaces collections created
            // by constructors instead of appending to them, so entries are not doubled.
            JsonSerializerSettings settings = new JsonSerializerSettings
            {
                TypeNameHandling = TypeNameHandling.All,
                ObjectCreationHandling = ObjectCreationHandling.Replace
            };

            string json = JsonConvert.SerializeObject(documentElement, settings);
            // Deserializes to the source's runtime type, producing a new object graph separate
            // from the source.
            return JsonConvert.DeserializeObject(json, documentElement.GetType(), settings) as iDocumentElement;
        }

        private void TreeView_MouseMove(object sender, MouseEventArgs e)
        {
            try
            {
                // A drag needs the left button held, a selected value, and a recorded press (X
                // above the int.MinValue sentinel).
                if (e.LeftButton == MouseButtonState.Pressed && _tvw.SelectedValue != null && _lastMouseDown.X > int.MinValue)
                {
                    Point currentPos = e.GetPosition(_tvw);

                    // The threshold is 10 units on either axis. A press at (50,50) and a move to
                    // (58,61) starts a drag because the Y distance is 11; a move to (58,59) does
                    // not.
                    if ((Math.Abs(currentPos.X - _lastMouseDown.X) > 10.0) ||
                        (Math.Abs(currentPos.Y - _lastMouseDown.Y) > 10.0))
                    {
                        draggedItem = _tvw.SelectedElement;
                        if (draggedItem != null)
                        {
                            // The preview is reused when the same item is dragged again and
                            // rebuilt when the ID differs.
                            if (_dragPreview == null || _dragPreview.ID != draggedItem.ID)
                            {
                                _dragPreview = new DragPreview();
                                _dragPreview.ID = draggedItem.ID;
                                _dragPreview._type.Text = draggedItem.DocumentElement.Type.ToString();
                                _dragPreview._title.Text = draggedItem.DocumentElement.Description;
                            }


                            // DoDragDrop blocks until the drop ends. TreeView_Drop sets _target
                            // and reports Move, so the actual rearranging happens here, after the
                            // call returns.
                            if (DragDrop.DoDragDrop(_tvw, _tvw.SelectedValue, DragDropEffects.Move) == DragDropEffects.Move)
                            {
                                // A drop onto the dragged item itself is ignored; the IDs are
                                // compared as strings.
                                if (_target != null && (draggedItem.ID.ToString().Equals(_target.Item1.ID.ToString()) == false))
                                {
                                    if (MoveStoryboard(draggedItem, _target.Item1, _target.Item2))
                                    {
                                        RefreshTreeView(draggedItem);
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
            }
            catch
            {
                // Any exception during the drag is swallowed, and the event is marked handled.
                e.Handled = true;
            }
        }

        private void TreeView_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                // Resolves the element under the pointer. A null result returns without drawing a
                // mark.
                TreeViewElement target = GetDropStoryboardLocation(e);
                if (target == null) return;

                // A drag that did not start in this control has no draggedItem. It is marked
                // handled without a mark.
                if (draggedItem != null)
                {
                    // The preview's CanDrop flag follows the current target. A refused target
                    // returns before any new adorner is drawn.
                    bool dropOK = this.CanDrop(draggedItem, target);
                    if (_dragPreview != null)
                        _dragPreview.CanDrop = dropOK;
                    if (dropOK == false)
                        return;
                }
                else
                {
                    e.Handled = true;
                    return;
                }

                TreeViewItem itemOver = _tvw.ContainerFromItem(target);
                AdornerLayer layer = AdornerLayer.GetAdornerLayer(itemOver);

                if (_adorner != null)
                {
                    layer.Remove(_adorner);
                }
                // The adorner type mirrors where MoveStoryboard will put the item. AboveNode gets
                // a TreeViewAdorner, and a target that can contain the dragged element gets a
                // ChildTreeViewAdorner. A same-kind target gets an AfterContainerTreeViewAdorner
                // when expanded and a BottomTreeViewAdorner when collapsed.
                var loc = GetInsertMarkLocation(itemOver, e);
                if (loc == TreeViewEx.InsertMarkLocations.AboveNode)
                    _adorner = new TreeViewAdorner(itemOver);
                else
                {
                    if (draggedItem.DocumentElement is ColumnElement)
                    {
                        if (target.DocumentElement is RowElement)
                        {
                            _adorner = new ChildTreeViewAdorner(itemOver);
                        }
                        else if (target.DocumentElement is ColumnElement)
                        {
                            if (itemOver.IsExpanded)
                                _adorner = new AfterContainerTreeViewAdorner(itemOver);
                            else
                                _adorner = new BottomTreeViewAdorner(itemOver);
                        }
                    }
                    else
                    {
                        // A non-column over a column becomes its first child, so the child adorner
                        // is shown. Any non-row, non-column target gets the bottom adorner.
                        if (target.DocumentElement is ColumnElement)
                        {
                            _adorner = new ChildTreeViewAdorner(itemOver);
                        }
                        else if (target.DocumentElement is RowElement)
                        {
                            if (itemOver.IsExpanded)
                                _adorner = new AfterContainerTreeViewAdorner(itemOver);
                            else
                                _adorner = new BottomTreeViewAdorner(itemOver);
                        }
                        else
                            _adorner = new BottomTreeViewAdorner(itemOver);
                    }
                }

                layer.Add(_adorner);

                e.Handled = true;
            }
            catch
            {
                e.Handled = true;
            }
        }

        private void TreeViewItem_DragEnter(object sender, DragEventArgs e)
        {
            // Only entries whose source is an item's ContentPresenter start the expand timer.
            if (e.Source is ContentPresenter)
            {
                TreeViewElement element = ((ContentPresenter)e.Source).Content as TreeViewElement;

                TreeViewItem item = _tvw.ContainerFromItem(element);
                // Stopping and restarting the timer on each entry makes the 1200 ms count start
                // again for the item entered most recently.
                if (_expandTimer.IsEnabled)
                {
                    _expandTimer.Stop();
                }
                if (item.IsExpanded == false)
                {
                    // The handler added by an earlier call is removed, so only the item entered
                    // last expands.
                    if (_expandTickHandler != null) _expandTimer.Tick -= _expandTickHandler;
                    _expandTickHandler = (s, args) => { item.IsExpanded = true; _expandTimer.Stop(); };
                    _expandTimer.Tick += _expandTickHandler;
                    _expandTimer.Start();
                }

                e.Handled = true;
            }
        }

        private void TreeViewItem_DragLeave(object sender, DragEventArgs e)
        {
            // Leaving an item removes the current insert mark; DragOver draws a fresh one on the
            // next item.
            TreeViewElement target = GetDropStoryboardLocation(e);
            if (target == null) return; ;

            AdornerLayer layer = AdornerLayer.GetAdornerLayer(_tvw.ContainerFromItem(target));

            if (_adorner != null)
            {
                layer.Remove(_adorner);
            }
        }

        private void TreeView_Drop(object sender, DragEventArgs e)
        {
            try
            {
                // Effects start as None, so an invalid drop reports no move to DoDragDrop. They
                // become Move only once both a target container and a dragged item are known.
                e.Effects = DragDropEffects.None;
                e.Handled = true;
                // Dropping ends the preview, so the next drag builds a new one even for the same
                // item.
                _dragPreview = null;

                TreeViewElement target = GetDropStoryboardLocation(e);
                if (target == null) return;

                TreeViewElement targetItem = target;

                TreeViewItem itemOver = _tvw.ContainerFromItem(targetItem);

                if (itemOver != null)
                {
                    if (draggedItem != null)
                    {
                        // The location is computed again from the drop point rather than taken
                        // from the last DragOver.
                        TreeViewEx.InsertMarkLocations loc = GetInsertMarkLocation(itemOver, e);
                        _target = Tuple.Create(targetItem, loc);

                        e.Effects = DragDropEffects.Move;

                        AdornerLayer layer = AdornerLayer.GetAdornerLayer(itemOver);
                        if (_adorner != null)
                        {
                            layer.Remove(_adorner);
                        }

                        // A pending hover expansion is cancelled so the tree does not expand after
                        // the drop.
                        if (_expandTimer.IsEnabled)
                        {
                            _expandTimer.Stop();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("--> " + ex.Message);
            }
        }


        private void tvw_GiveFeedback(object sender, GiveFeedbackEventArgs e)
        {

            // Renders the preview into a cursor on every feedback event, with the hot spot at its
            // top-left corner, and turns off the default drag cursors.
            Mouse.SetCursor(ConvertToCursor(_dragPreview, new Point(0, 0)));

            e.UseDefaultCursors = false;
            e.Handled = true;
        }


        /// <summary>
        /// Helper to return a parent object of a specific type
        /// </summary>
        /// <typeparam name="TObject"></typeparam>
        /// <param name="child"></param>
        /// <returns></returns>
        private static TObject FindVisualParent<TObject>(UIElement child) where TObject : UIElement
        {
            // The search starts at the child's parent, so the child itself is never returned, even
            // if it is a TObject. Returns null when no ancestor matches.
            if (child == null)
                return null;

            UIElement parent = VisualTreeHelper.GetParent(child) as UIElement;

            while (parent != null)
            {
                TObject found = parent as TObject;
                if (found != null)
                    return found;
                else
                    parent = VisualTreeHelper.GetParent(parent) as UIElement;
            }

            return null;
        }

        /// <summary>
        /// Determine the nearest TreeViewItem.
        /// </summary>
        /// <param name="element">Source element.</param>
        /// <returns>Nearest TreeViewItem. Null if not found.</returns>
        private TreeViewItem GetNearestContainer(UIElement element)
        {
            // Walk up the element tree to find the nearest TreeViewItem.
            TreeViewItem container = element as TreeViewItem;

            // Unlike FindVisualParent, this checks the starting element too. When the walk reaches
            // the root without a match, it returns null.
            while ((container == null) && (element != null))
            {
                element = VisualTreeHelper.GetParent(element) as UIElement;

                container = element as TreeViewItem;
            }

            return container;
        }

        private TreeViewElement GetDropStoryboardLocation(DragEventArgs e)
        {
            try
            {
                // A null container or a Header that is not a TreeViewElement throws. The catch
                // turns both cases into null, meaning there is no target.
                var item = (TreeViewElement)GetNearestContainer(e.OriginalSource as UIElement).Header;

                return item;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Moves sourceItem relative to targetItem while keeping the nesting rules: a column goes
        /// into a row (as its first child) or after another column, and any other element goes into
        /// a column (as its first child) or after a non-column sibling. AboveNode moves a non-column
        /// element to the first position at the top level.
        /// </summary>
        private bool MoveStoryboard(TreeViewElement sourceItem, TreeViewElement targetItem, TreeViewEx.InsertMarkLocations insertLocation = TreeViewEx.InsertMarkLocations.BelowNode)
        {
            // CanDrop and DropHasNoEffect run before anything is changed, so a refused or no-op
            // drop leaves both the tree and the documents untouched.
            if (CanDrop(sourceItem, targetItem) == false)
            {
                return false;
            }


            if (DropHasNoEffect(sourceItem, targetItem))
            {
                return false;
            }

            if (sourceItem == null) return false;
            if (targetItem == null) return false;

            TreeViewElement sourceParent = sourceItem.Parent;
            TreeViewElement targetParent = targetItem.Parent;

            // A column may not be placed at the top level.
            if (insertLocation == TreeViewEx.InsertMarkLocations.AboveNode && sourceItem.DocumentElement is ColumnElement)
                return false;

            // The original indexes are saved before removal, so the catch block can put the element
            // back where it was, in the tree and in its document container, if the insert fails.
            int sourceIndex;
            // A value of -1 means the source's entry was not removed from a document container, so
            // the rollback skips that restore.
            int documentIndex = -1;

            // The source's position is read before removal; the catch block reinserts it at this
            // index.
            if (sourceParent != null)
                sourceIndex = sourceParent.Children.IndexOf(sourceItem);
            else
                sourceIndex = LayoutSequence.IndexOf(sourceItem);

            try
            {


                if (sourceParent != null)
                {
                    if (sourceParent.Children.Contains(sourceItem))
                    {
                        sourceParent.Children.Remove(sourceItem);

                        // The document entry is removed only when the old parent's document
                        // element is an iDocumentContainer.
                        if (sourceParent.DocumentElement is iDocumentContainer container)
                        {
                            documentIndex = container.Children.IndexOf(sourceItem.DocumentElement);
                            container.Children.Remove(sourceItem.DocumentElement);
                        }
                    }
                }
                else
                {
                    if (LayoutSequence.Contains(sourceItem))
                    {
                        LayoutSequence.Remove(sourceItem);
                    }
                }

                // AboveNode puts the element first at the top level, ahead of the current first
                // element, and clears its Parent.
                if (insertLocation == TreeViewEx.InsertMarkLocations.AboveNode)
                {
                    LayoutSequence.Insert(0, sourceItem);

                    sourceItem.Parent = null;
                }
                else
                {
                    if (sourceItem.DocumentElement is ColumnElement)
                    {
                        // A column dropped on a row becomes the row's first child.
                        if (targetItem.DocumentElement is RowElement)
                        {
                            targetItem.Children.Insert(0, sourceItem);
                            sourceItem.Parent = targetItem;
                        }
                        else if (targetItem.DocumentElement is ColumnElement)
                        {
                            if (targetParent != null)
                            {
                                // A column dropped on a column goes directly after it in the
                                // shared parent's Children.
                                var idx = targetParent.Children.IndexOf(targetItem);
                                targetParent.Children.Insert(idx + 1, sourceItem);
                                sourceItem.Parent = targetParent;
                            }
                            else
                            {
                                // A column can only be placed after another column when that
                                // column has a parent row. A top-level column has no row to insert
                                // into, so the move is refused through the catch block, which puts
                                // the source back where it was.
                                throw new InvalidOperationException("A column can only follow a column inside a row.");
                            }
                        }
                        else
                            return false;
                    }
                    else
                    {
                        // A non-column dropped on a column becomes that column's first child.
                        if (targetItem.DocumentElement is ColumnElement)
                        {
                            targetItem.Children.Insert(0, sourceItem);
                            sourceItem.Parent = targetItem;

                        }
                        else
                        {
                            if (targetParent == null)
                            {
                                // The index is taken after the source was removed. With [A,B,C],
                                // dropping A on B removes A to give [B,C]; B is at 0, so A is
                                // inserted at 1, giving [B,A,C].
                                int idx = LayoutSequence.IndexOf(targetItem);
                                LayoutSequence.Insert(idx + 1, sourceItem);

                                sourceItem.Parent = null;
                            }
                            else
                            {
                                // Inside a parent, a row target and any other non-column target
                                // both get the source placed directly after them in the parent's
                                // Children.
                                if (targetItem.DocumentElement is RowElement)
                                {
                                    int idx = targetParent.Children.IndexOf(targetItem);
                                    targetParent.Children.Insert(idx + 1, sourceItem);
                                    sourceItem.Parent = targetParent;
                                }
                                else if (targetParent != null)
                                {
                                    int idx = targetParent.Children.IndexOf(targetItem);
                                    targetParent.Children.Insert(idx + 1, sourceItem);
                                    sourceItem.Parent = targetParent;
                                }
                                else
                                    return false;
                            }
                        }
                    }
                }

                //Animate the move
                TreeViewItem sourceTreeViewItem = _tvw.ContainerFromItem(sourceItem);

                // Fades the moved item in, from opacity 0 to 1 over 0.2 seconds.
                DoubleAnimation doubleAnimation = new DoubleAnimation(0, 1, TimeSpan.FromSeconds(0.2));
                sourceTreeViewItem.BeginAnimation(FrameworkElement.OpacityProperty, doubleAnimation);

                _tvw.AfterMoveActions(sourceItem.PrevItem);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Move Failed: " + ex.Message);
                // The rollback restores the tree collection and the document container's entry
                // removed above.
                if (sourceParent != null)
                {
                    // The saved sourceIndex restores the old tree position. documentIndex is
                    // reinserted only when it was recorded.
                    sourceParent.Children.Insert(sourceIndex, sourceItem);
                    if (documentIndex >= 0)
                        ((iDocumentContainer)sourceParent.DocumentElement).Children.Insert(documentIndex, sourceItem.DocumentElement);
                }
                else
                {
                    LayoutSequence.Insert(sourceIndex, sourceItem);
                }
                return false;
            }

            NotifyPropertyChanged("LessonMaps");

            return true;
        }

        private bool CanDrop(TreeViewElement sourceItem, TreeViewElement targetItem)
        {
            if (sourceItem == null) return false;
            if (targetItem == null) return false;
            // The same ID means the item itself, which is never a valid target.
            if (sourceItem.ID == targetItem.ID) return false;

            // cannot move onto self or any descendants of self
            if (IsDescendantOf(targetItem, sourceItem))
                return false;

            try
            {
                TreeViewElement sourceParent = sourceItem.Parent;
                TreeViewElement targetParent = targetItem.Parent;

                // A column may drop on a row (becoming its first child) or on a column (following
                // it). Other elements are accepted for any target that passed the checks above;
                // MoveStoryboard then decides the placement.
                if (sourceItem.DocumentElement is ColumnElement)
                {
                    if (targetItem.DocumentElement is RowElement || targetItem.DocumentElement is ColumnElement)
                        return true;
                    else
                        return false;
                }
                else
                {
                    if (_layoutSequenceData.FirstOrDefault() == targetItem)
                        return true;

                    if (targetItem.DocumentElement is ColumnElement)
                        return true;

                    return true;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Walks up from the item's parent, so an item is not its own descendant. This stops a node
        /// being dropped into its own subtree, such as a row onto one of its columns.
        /// </summary>
        static bool IsDescendantOf(TreeViewElement item, TreeViewElement ancestor)
        {
            if (item == null || ancestor == null)
                return false;

            // Start checking from the parent
            for (TreeViewElement current = item.Parent; current != null; current = current.Parent)
            {
                if (current == ancestor)
                    return true;
            }

            return false;
        }

        /// <summary>
        /// True when the move would leave the source where it already is: a column already first in
        /// the target row, an element already first in the target column, or a source already right
        /// after the target through NextItem. A non-column over a row always counts as a real move.
        /// </summary>
        protected bool DropHasNoEffect(TreeViewElement sourceItem, TreeViewElement targetItem)
        {
            if (sourceItem.DocumentElement is ColumnElement)
            {
                if (targetItem.DocumentElement is RowElement)
                {
                    return targetItem.Children.IndexOf(sourceItem) == 0;
                }
                else if (targetItem.DocumentElement is ColumnElement)
                {
                    return (targetItem.NextItem == sourceItem);
                }
            }
            else
            {
                if (targetItem.DocumentElement is RowElement)
                    return false;
                else if (targetItem.DocumentElement is ColumnElement)
                    return targetItem.Children.IndexOf(sourceItem) == 0;
                else
                    return targetItem.NextItem == sourceItem;
            }

            return false;
        }

        private TreeViewEx.InsertMarkLocations GetInsertMarkLocation(TreeViewItem item, DragEventArgs e)
        {
            // Starts from the event source and looks for the item row's ContentPresenter. Whenever
            // an element's Parent is a Grid, the last ContentPresenter child of that Grid is
            // taken; any other parent ends the search.
            object ancestor = e.Source;
            // loop until we find the parent grid or we run out of tree
            while ((null != ancestor) && !(ancestor is ContentPresenter))
            {
                if ((ancestor as FrameworkElement).Parent is Grid)
                {
                    //loop through the childrenof that grid
                    var gridParent = (ancestor as FrameworkElement).Parent as Grid;
                    foreach (var child in gridParent.Children)
                    {
                        if (child is ContentPresenter)
                        {
                            ancestor = child;
                        }
                    }

                    if ((ancestor is ContentPresenter) == false)
                        ancestor = null;
                }
                else
                {
                    ancestor = null;
                }
            }

            var contentPresenter = ancestor as ContentPresenter;

            if (contentPresenter == null)
            {
                // Without a presenter, the location is Invalid.
                return TreeViewEx.InsertMarkLocations.Invalid;
            }
            else
            {
                if (contentPresenter.DataContext is TreeViewElement)
                {
                    // Only the first top-level element can yield AboveNode. With a presenter
                    // height of 24, a pointer Y of 9 returns AboveNode and a Y of 15 returns
                    // BelowNode. Any other presenter gets BelowNode.
                    if (_layoutSequenceData[0] == (TreeViewElement)contentPresenter.DataContext)
                    {
                        //in root
                        if (e.GetPosition(item).Y < (contentPresenter.DesiredSize.Height / 2))
                            return TreeViewEx.InsertMarkLocations.AboveNode;
                        else
                            return TreeViewEx.InsertMarkLocations.BelowNode;
                    }
                }
            }

            return TreeViewEx.InsertMarkLocations.BelowNode;
        }

        private System.Windows.Input.Cursor ConvertToCursor(UIElement control, Point hotSpot)
        {
            MemoryStream curHeader = new MemoryStream();
            MemoryStream imageStream = new MemoryStream();

            // Measures with unbounded space and arranges at the desired size, so the preview,
            // which is created on its own and not shown, has a layout before it is rendered at 96
            // DPI.
            control.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            Rect rect = new Rect(0, 0, control.DesiredSize.Width, control.DesiredSize.Height);

            RenderTargetBitmap rtb = new RenderTargetBitmap((int)control.DesiredSize.Width, (int)control.DesiredSize.Height, 96, 96, PixelFormats.Pbgra32);
            control.Arrange(rect);
            rtb.Render(control);

            // The bitmap is encoded as PNG, and those bytes are appended after the header written
            // below.
            BitmapEncoder encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(rtb));
            encoder.Save(imageStream);

            curHeader.Write(new byte[2], 0, 2);
            curHeader.Write(new byte[2] { 0x02, 0x00 }, 0, 2);
            curHeader.Write(new byte[2] { 0x01, 0x00 }, 0, 2);

            curHeader.Write(new byte[1] { (byte)control.DesiredSize.Width }, 0, 1);
            curHeader.Write(new byte[1] { (byte)control.DesiredSize.Height }, 0, 1);
            curHeader.Write(new byte[1] { 0 }, 0, 1);
            curHeader.Write(new byte[1] { 0 }, 0, 1);

            curHeader.Write(new byte[2] { (byte)hotSpot.X, 0 }, 0, 2);
            curHeader.Write(new byte[2] { (byte)hotSpot.Y, 0 }, 0, 2);

            byte[] imageLength = { 0, 0, 0, 0 };

            // The PNG length is written as four little-endian bytes; for example, 0x00012A3C
            // becomes 3C 2A 01 00.
            UInt32 val = (UInt32)imageStream.Length;
            imageLength[0] = (byte)(val & 0x000000FF);
            imageLength[1] = (byte)((val & 0x0000FF00) >> 8);
            imageLength[2] = (byte)((val & 0x00FF0000) >> 16);
            imageLength[3] = (byte)((val & 0xFF000000) >> 24);

            curHeader.Write(imageLength, 0, 4);
            curHeader.Write(new byte[4] { 22, 0, 0, 0 }, 0, 4);

            // Rewinds the PNG stream before copying it after the header, then rewinds the result
            // so Cursor reads from the start.
            imageStream.Seek(0, SeekOrigin.Begin);
            imageStream.CopyTo(curHeader);

            curHeader.Seek(0, SeekOrigin.Begin);
            return new System.Windows.Input.Cursor(curHeader);
        }

        private void RefreshTreeView(TreeViewElement movedItem)
        {
            if (_tvw == null)
                return;

            #region refresh the treeview so it adjusts the triangle/line graphic

            // Runs only when the moved item has a previous item or sits at the top level. Removing
            // and reinserting the neighbour at the same index keeps the order but makes the tree
            // regenerate its container.
            if (movedItem.PrevItem != null || movedItem.Parent == null)
            {
                //this forces the treeview item to refresh so the line align properly
                if (movedItem.Parent == null)
                {
                    // For a top-level item, the neighbour is the element just before it in
                    // LayoutSequence; an item at index 0 has none, so nothing is refreshed.
                    var idx = LayoutSequence.IndexOf(movedItem);
                    // force that item that previously had the arrow to refresh and align right
                    if (idx > 0)
                    {
                        var prevItem = LayoutSequence[idx - 1];
                        var i = LayoutSequence.IndexOf(prevItem);
                        try
                        {
                            LayoutSequence.Remove(prevItem);
                            LayoutSequence.Insert(i, prevItem);
                            prevItem.Parent = null;
                        }
                        catch
                        {
                        }
                    }
                }
                else
                {
                    //this forces the treeview item to refresh so the line align properly
                    TreeViewElement previousItem = movedItem.PrevItem;
                    try
                    {
                        // Reinserting at the same index leaves the order unchanged. Exceptions are
                        // ignored, so a failed refresh never blocks the selection update below.
                        var i = previousItem.Parent.Children.IndexOf(previousItem);
                        previousItem.Parent.Children.Remove(previousItem);
                        previousItem.Parent.Children.Insert(i, previousItem);
                        previousItem.Parent = previousItem.Parent;
                    }
                    catch
                    {
                    }
                }
            }

            #endregion

            // Setting SelectedItem selects the item, scrolls it into view and raises
            // PropertyChanged. ElementMoveComplete then fires after both moves and pastes.
            SelectedItem = movedItem.ID;

            ElementMoveComplete?.Invoke(this, new EventArgs());
        }

        /// <summary>
        /// Searches container generators recursively: first this level, then the direct items of
        /// each realized child container, then that child's descendants. Items whose ancestors have
        /// no generated container are not reached, and null is returned.
        /// </summary>
        private TreeViewItem ContainerFromItem(ItemContainerGenerator containerGenerator, object item)
        {
            TreeViewItem container = (TreeViewItem)containerGenerator.ContainerFromItem(item);

            if (container != null)
                return container;

            foreach (object childItem in containerGenerator.Items)
            {
                TreeViewItem childContainer = containerGenerator.ContainerFromItem(childItem) as TreeViewItem;

                if (childContainer != null)
                {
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
    }
}
