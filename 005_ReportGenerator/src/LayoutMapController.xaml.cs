using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ReportGenerator
{

    public partial class LayoutMapController : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Encapsulates the ComponentModel.PropertyChanged event. Used mainly for INotifyPropertyChanged interface.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Invokes the ComponentModel.PropertyChanged event. Used mainly for INotifyPropertyChanged interface.
        /// </summary>
        /// <param name="info">The notification information.</param>
        protected void NotifyPropertyChanged(String info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        /// <summary>
        /// Sent when the Layout Treeview has changed.
        /// </summary>
        public event LayoutMapChangedEventHandler LayoutMapChanged;

        /// <summary>
        /// Sent when the user selects a new element in the layout tree.
        /// </summary>
        public event SelectionChangedEventHandler SelectionChanged;

        /// <summary>
        /// Sets up the layout and starts listening for Singleton updates.
        /// </summary>
        public LayoutMapController()
        {
            InitializeComponent();

            (this.Content as FrameworkElement).DataContext = this;

            // Start listening for updates to the layout Data
            Singleton.Instance.LayoutDataUpdated += Instance_LayoutDataUpdated;
        }
        private void Instance_LayoutDataUpdated(object sender, EventArgs e)
        {
            // Re-pushes the current Layout so the editor shows data changed elsewhere.
            _layoutMapEditor.LayoutSequence = Layout;
        }

        /// <summary>
        /// Handles key events from the tree view control. 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void OnKeyUp(object sender, KeyEventArgs e)
        {
            // If the user pressed the Delete key...
            if (e.Key == Key.Delete)
            {
                // Tell the controller to delete the item
                if (DeleteElement())
                {
                    // Update the parent ui
                    LayoutMapChanged?.Invoke(this, EventArgs.Empty);
                }

                // Marking the key handled stops the Delete press from reaching parent elements,
                // whether or not a deletion took place.
                e.Handled = true;
            }
        }

        /// <summary>
        /// Declares the layout dependency property.
        /// </summary>
        public static readonly DependencyProperty LayoutProperty = DependencyProperty.Register("Layout", typeof(ObservableCollection<TreeViewElement>), typeof(LayoutMapController), new PropertyMetadata(null, OnLayoutDataChanged));

        /// <summary>
        /// Gets and sets the Layout data observable collection insnstance.
        /// </summary>
        public ObservableCollection<TreeViewElement> Layout
        {
            get { return (ObservableCollection<TreeViewElement>)GetValue(LayoutProperty); }
            set { SetValue(LayoutProperty, value); }
        }

        /// <summary>
        /// Monitors the Layout data dependency property. 
        /// </summary>
        /// <param name="d"></param>
        /// <param name="e"></param>
        static void OnLayoutDataChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Save our instance
            LayoutMapController g = d as LayoutMapController;

            // NewValue may be null or a collection of another type; either way the editor gets
            // null as its sequence.
            g._layoutMapEditor.LayoutSequence = e.NewValue as ObservableCollection<TreeViewElement>;
        }

        /// <summary>
        /// Deselects all items in the layout (Used to show the full layout in the ui)
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnDocumentElementClick(object sender, RoutedEventArgs e)
        {
            // Clearing the selection lets the add-element rules treat the insert point as "nothing
            // selected".
            this._layoutMapEditor.DeselectAll();
        }

        /// <summary>
        /// Handles the completion of a editor element move. 
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnElementMoveComplete(object sender, EventArgs e)
        {
            // Moves made by dragging in the editor report back through the same event as button
            // moves.
            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
        }

        void OnModifyLayoutMap(object sender, RoutedEventArgs e)
        {
            Button button = sender as Button;

            // Update the Codebehind with the current Layout
            _layoutMapEditor.LayoutSequence = Layout;

            // Dispatch is by the x:Name set in the XAML; a button renamed there silently falls
            // through with no action.
            switch (button.Name)
            {
                case "btnMoveElementUp":
                    {
                        // Move the item up in the element hierarchy
                        if (this._layoutMapEditor.CanMoveItem(MoveTypes.Up) && this._layoutMapEditor.MoveItem(MoveTypes.Up))
                        {
                            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
                        }
                    }
                    break;
                case "btnMoveElementDown":
                    {
                        // Move the item down in the element hierarchy
                        if (this._layoutMapEditor.CanMoveItem(MoveTypes.Down) && this._layoutMapEditor.MoveItem(MoveTypes.Down))
                        {
                            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
                        }
                    }
                    break;
                // The indent and outdent cases need buttons named btnIndentElement and
                // btnOutdentElement to be reached.
                case "btnIndentElement":
                    {
                        // Indent the item in the element hierarchy
                        if (this._layoutMapEditor.CanMoveItem(MoveTypes.Indent) && this._layoutMapEditor.MoveItem(MoveTypes.Indent))
                        {
                            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
                        }
                    }
                    break;
                case "btnOutdentElement":
                    {
                        // Outdent the item in the element hierarchy
                        if (this._layoutMapEditor.CanMoveItem(MoveTypes.Outdent) && this._layoutMapEditor.MoveItem(MoveTypes.Outdent))
                        {
                            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
                        }
                    }
                    break;

                case "btnDeleteElement":
                    {
                        if (DeleteElement())
                        {
                            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
                        }
                    }
                    break;

                // Expand and collapse change only the view, so no LayoutMapChanged is raised.
                case "btnExpandAllElements":
                    this._layoutMapEditor.ExpandAll();
                    break;

                case "btnCollapseAllElements":
                    this._layoutMapEditor.CollapseAll();
                    break;
            }
        }

        #region Layout Map Add Element
        /// <summary>
        /// Adds a document element to the layout. 
        /// </summary>
        /// <param name="element">The document element to add.</param>
        void AddElement(iDocumentElement element)
        {
            try
            {
                TreeViewElement newElement = null;

                if (_layoutMapEditor.SelectedElement != null)
                {
                    // If the selected element is a container, Insert the new element directly below the container element
                    if (_layoutMapEditor.SelectedElement.DocumentElement as iDocumentContainer != null)
                    {
                        //  Create a new element inside the container
                        newElement = new TreeViewElement(element, _layoutMapEditor.SelectedElement, "");

                        // The constructor is also given the selected element, but Parent is set
                        // here so the new node's Parent always matches the collection it is
                        // inserted into.
                        newElement.Parent = _layoutMapEditor.SelectedElement;
                        // Index 0 puts the new element first inside the selected container rather
                        // than after its existing children.
                        _layoutMapEditor.SelectedElement.Children.Insert(0, newElement);
                    }
                    else if (_layoutMapEditor.SelectedElement.Parent == null)
                    {
                        newElement = new TreeViewElement(element, null, "");

                        // A top-level selection is found in LayoutSequence itself; if it is
                        // missing the index is forced to 0, so the element goes in at position 1
                        // rather than the top.
                        int index = _layoutMapEditor.LayoutSequence.IndexOf(_layoutMapEditor.SelectedElement);
                        if (index < 0)
                        {
                            index = 0;
                        }

                        // Inserting at index + 1 places the new element directly after the
                        // selected one; for a selection at index 2 the new element lands at 3.
                        _layoutMapEditor.LayoutSequence.Insert(index + 1, newElement);

                    }
                    // ElSE add the element directly after the selected element in its parent container
                    else if (_layoutMapEditor.SelectedElement.Parent.DocumentElement as iDocumentContainer != null)
                    {
                        // The selected element, not its parent, is passed to the constructor here,
                        // while Parent is then set to the selected element's parent on the next
                        // lines.
                        newElement = new TreeViewElement(element, _layoutMapEditor.SelectedElement, "");
                        // If the selection is not found among its parent's children, the index
                        // falls back to 0 and the new element becomes the second child.
                        int index = _layoutMapEditor.SelectedElement.Parent.Children.IndexOf(_layoutMapEditor.SelectedElement);
                        if (index < 0)
                        {
                            index = 0;
                        }
                        newElement.Parent = _layoutMapEditor.SelectedElement.Parent;
                        _layoutMapEditor.SelectedElement.Parent.Children.Insert(index + 1, newElement);
                    }
                    // OTHERWISE add the element at the top of the layout
                    else
                    {
                        // Reached when the selected element has a parent that is not a container;
                        // the new element then goes to the top of the layout instead of beside the
                        // selection.
                        newElement = new TreeViewElement(element, null, "");

                        _layoutMapEditor.LayoutSequence.Insert(0, newElement);
                    }
                }
                // OTHERWISE add the element at the top of the layout
                else
                {
                    newElement = new TreeViewElement(element, null, "");

                    _layoutMapEditor.LayoutSequence.Insert(0, newElement);
                }

                // Select the Element
                _layoutMapEditor.SelectedItem = newElement?.ID;

                // Udpate the UI
                Layout = _layoutMapEditor.LayoutSequence;
                LayoutMapChanged?.Invoke(this, EventArgs.Empty);
            }
            catch (Exception ex)
            {
                // Only the message is kept; the original exception type and stack are not passed
                // on, and the caller shows this message in a box.
                throw new Exception(ex.Message);
            }
        }
        #endregion

        #region Page Elements
        /// <summary>
        /// Adds a paragraph element to the layout
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnAddParagraph(object sender, RoutedEventArgs e)
        {
            // The button binding may be stale, so the rule is checked again before anything is
            // created.
            if (!LayoutMapCanAddParagraph)
            {
                return;
            }

            try
            {
                ParagraphElement par = new ParagraphElement("");
                AddElement(par);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error adding Paragraph\n\nError: " + ex.Message, "Add Element Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Adds a row element to the layout.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnAddRow(object sender, RoutedEventArgs e)
        {
            if (!LayoutMapCanAddRow)
            {
                return;
            }
            try
            {
                RowElement row = new RowElement();
                AddElement(row);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error adding Columns\n\nError: " + ex.Message, "Add Element Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Adds a column element to the layout.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnAddColumn(object sender, RoutedEventArgs e)
        {
            if (!LayoutMapCanAddColumn)
            {
                return;
            }

            ColumnElement col = new ColumnElement();

            // Create the LayoutMap node
            TreeViewElement newElement = new TreeViewElement(col, _layoutMapEditor.SelectedElement, "");

            // Add the new column
            if (_layoutMapEditor.SelectedElement != null)
            {
                // The column branch reads SelectedElement.Parent without a null check, so a
                // selected column must always have a parent.
                if (_layoutMapEditor.SelectedElement.DocumentElement as ColumnElement != null)
                {
                    // add it after the selected column
                    int index = _layoutMapEditor.SelectedElement.Parent.Children.IndexOf(_layoutMapEditor.SelectedElement);
                    if (index < 0)
                    {
                        index = 0;
                    }

                    // If the index is at the end of the line...
                    if (index == _layoutMapEditor.SelectedElement.Parent.Children.Count)
                    {
                        // Add it to the table
                        newElement.Parent = _layoutMapEditor.SelectedElement.Parent;
                        _layoutMapEditor.SelectedElement.Parent.Children.Add(newElement);
                    }
                    // Otherwise...
                    else
                    {
                        // Add it after the column
                        newElement.Parent = _layoutMapEditor.SelectedElement.Parent;
                        _layoutMapEditor.SelectedElement.Parent.Children.Insert(index + 1, newElement);
                    }
                }
                else if (_layoutMapEditor.SelectedElement.DocumentElement as RowElement != null)
                {
                    // Add it at the head of the row
                    _layoutMapEditor.SelectedElement.Children.Insert(0, newElement);
                    // Parent is set after the insert here, unlike the column branch, so handlers
                    // reacting to the insert will see the old Parent value.
                    newElement.Parent = _layoutMapEditor.SelectedElement;
                }
            }
            // OTHERWISE add it to the end of the hierarchy
            else
            {
                // With no selection the column goes to the end of the top level, while AddElement
                // puts other elements at the top.
                _layoutMapEditor.LayoutSequence.Add(newElement);
            }

            _layoutMapEditor.SelectedItem = newElement.ID;

            Layout = _layoutMapEditor.LayoutSequence;
            LayoutMapChanged?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Adds a graphic element to the layout
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnAddGraphic(object sender, RoutedEventArgs e)
        {
            if (!LayoutMapCanAddGraphic)
            {
                return;
            }
            try
            {
                GraphicElement graph = new GraphicElement("");
                AddElement(graph);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error adding Colum\n\nError: " + ex.Message, "Add Element Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        /// <summary>
        /// Adds a page break element to the layout
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void OnAddPageBreak(object sender, RoutedEventArgs e)
        {
            if (!LayoutMapCanAddPageBreak)
            {
                return;
            }
            try
            {
                PageBreakElement page = new PageBreakElement();
                AddElement(page);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Error adding Colum\n\nError: " + ex.Message, "Add Element Error", MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }
        #endregion

        #region Add Element Button States
        /// <summary>
        /// Gets whether or not the selected element can currently be moved up.
        /// </summary>
        public bool LayoutMapCanMoveUp
        {
            get
            {
                // Check the editor 
                return this._layoutMapEditor.CanMoveItem(MoveTypes.Up) && this._layoutMapEditor.SelectedItem != null;
            }
        }

        /// <summary>
        /// Gets whether or not the selected element can currently be moved down.
        /// </summary>
        public bool LayoutMapCanMoveDown
        {
            get
            {
                // Check the editor 
                return this._layoutMapEditor.CanMoveItem(MoveTypes.Down) && this._layoutMapEditor.SelectedItem != null;
            }
        }

        /// <summary>
        /// Gets whether or not the selected element can currently be indented.
        /// </summary>
        public bool LayoutMapCanIndent
        {
            get
            {
                // Check the editor 
                return this._layoutMapEditor.CanMoveItem(MoveTypes.Indent) && this._layoutMapEditor.SelectedItem != null;
            }
        }

        /// <summary>
        /// Gets whether or not the selected element can currently be outdented.
        /// </summary>
        public bool LayoutMapCanOutdent
        {
            get
            {
                // Check the editor 
                return this._layoutMapEditor.CanMoveItem(MoveTypes.Outdent) && this._layoutMapEditor.SelectedItem != null;
            }
        }

        /// <summary>
        /// Gets whether or not the selected element can currently be deleted.
        /// </summary>
        public bool LayoutMapCanDelete
        {
            get
            {
                // Check the editor 
                return this._layoutMapEditor.SelectedItem != null && this._layoutMapEditor.CanDeleteItem();
            }
        }

        /// <summary>
        /// Gets whether or not a row element can currently be added.
        /// </summary>
        public bool LayoutMapCanAddRow
        {
            get
            {
                // CASE 1:  No line is selected in the treeview
                if (_layoutMapEditor.SelectedElement == null) return true;

                // CASE 2:  Row is selected
                if (_layoutMapEditor.SelectedElement.DocumentElement.Type == ElementTypes.Row) return false;

                // CASE 3:  Anything Else is OK
                return true;
            }
        }

        /// <summary>
        /// Gets whether or not a column element can currently be added.
        /// </summary>
        public bool LayoutMapCanAddColumn
        {
            get
            {
                // CASE 1:  No line is selected in the treeview
                if (_layoutMapEditor.SelectedElement == null) return false;

                // CASE 2:  Row is selected
                if (_layoutMapEditor.SelectedElement.DocumentElement.Type == ElementTypes.Row) return true;

                // CASE 3: COlumn is selected
                if (_layoutMapEditor.SelectedElement.DocumentElement.Type == ElementTypes.Column) return true;

                // Otherwise
                return false;
            }
        }

        /// <summary>
        /// Gets whether or not a paragraph element can currently be added.
        /// </summary>
        public bool LayoutMapCanAddParagraph
        {
            get
            {
                // CASE 1:  No line is selected in the treeview
                if (_layoutMapEditor.SelectedElement == null) return true;

                // CASE 2:  Row is selected
                if (_layoutMapEditor.SelectedElement.DocumentElement.Type == ElementTypes.Row) return false;

                // CASE 3:  Anything Else is OK
                return true;
            }
        }

        /// <summary>
        /// Gets whether or not a graphic element can currently be added.
        /// </summary>
        public bool LayoutMapCanAddGraphic
        {
            get
            {
                // CASE 1:  No line is selected in the treeview
                if (_layoutMapEditor.SelectedElement == null) return true;

                // CASE 2:  Row is selected
                if (_layoutMapEditor.SelectedElement.DocumentElement.Type == ElementTypes.Row) return false;

                // CASE 3:  Anything Else is OK
                return true;
            }
        }

        /// <summary>
        /// Gets whether or not a page break element can currently be added.
        /// </summary>
        public bool LayoutMapCanAddPageBreak
        {
            get
            {
                // Page breaks NOT ALLOWED IN HEADER OR FOOTER!
                if (ProjectVariables.CurrentTemplateName == "HEADER") return false;
                if (ProjectVariables.CurrentTemplateName == "FOOTER") return false;

                // CASE 1:  No line is selected in the treeview
                if (_layoutMapEditor.SelectedElement == null) return true;

                // CASE 2:  Row is selected
                if (_layoutMapEditor.SelectedElement.DocumentElement.Type == ElementTypes.Row) return false;

                // CASE 3:  Anything Else is OK
                return true;
            }
        }
        #endregion

        #region Event - Selection Changed
        /// <summary>
        /// This event is sent by the editor control when the user selects a different tree view element. 
        /// </summary>
        /// <param name="sender"></param> <param name="e"></param>
        private void _layoutMapEditor_SelectionChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // No selection event or button refresh is sent before a layout has been assigned.
            if (Layout == null) return;

            // Raise the SelectionChanged event for the containing Form
            SelectionChanged?.Invoke(this, e);

            // Update the Button Enabled states
            UpdateButtons();
        }

        /// <summary>
        /// Updates the button states.
        /// </summary>
        void UpdateButtons()
        {
            NotifyPropertyChanged("LayoutMapCanMoveUp");
            NotifyPropertyChanged("LayoutMapCanMoveDown");
            NotifyPropertyChanged("LayoutMapCanIndent");
            NotifyPropertyChanged("LayoutMapCanOutdent");
            NotifyPropertyChanged("LayoutMapCanDelete");
            NotifyPropertyChanged("LayoutMapCanAddRow");
            NotifyPropertyChanged("LayoutMapCanAddColumn");
            NotifyPropertyChanged("LayoutMapCanAddParagraph");
            NotifyPropertyChanged("LayoutMapCanAddGraphic");
            NotifyPropertyChanged("LayoutMapCanAddPageBreak");
        }
        #endregion

        /// <summary>
        /// Deletes the current item from the Layout Page Structure
        /// </summary>
        private bool DeleteElement()
        {
            // If there is no selected item
            if (_layoutMapEditor.SelectedItem == null)
                return false;

            // If there is no selected Element
            if (_layoutMapEditor.SelectedElement == null)
                return false;

            // Delete the Element (asking confirmation)
            try
            {
                // Get the Element Node (if NULL, then exit)
                TreeViewElement theElement = _layoutMapEditor.SelectedElement;
                if (theElement == null)
                    return false;

                string delPrompt = "Are you sure you would like to delete this element? ";
                // The prompt warns that children are removed with their parent.
                if (theElement.Children.Count > 0)
                    delPrompt = "Are you sure you would like to delete this element and all of it's children?";

                if (MessageBox.Show(delPrompt, "Delete Element", MessageBoxButton.OKCancel, MessageBoxImage.Question) == MessageBoxResult.OK)
                    return _layoutMapEditor.DeleteItem();
                return false;
            }
            catch
            {
                // Any failure during the prompt or delete is reported as "nothing deleted".
                return false;
            }
        }
    }
}
