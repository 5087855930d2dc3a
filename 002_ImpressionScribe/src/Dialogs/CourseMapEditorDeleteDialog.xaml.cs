/*
 * Shows a window asking how to delete a selected course-map tree node, and exposes the chosen
 * action to the caller. The constructor copies the node's text, image key and child count into
 * bindable properties. OnDeleteClick turns the two radio buttons into Action, then sets
 * DialogResult and closes. Callers read Action after the window closes.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for CourseMapEditorDeleteDialog.xaml
    /// </summary>
    public partial class CourseMapEditorDeleteDialog : System.Windows.Window
    {
        #region Constructors

        public CourseMapEditorDeleteDialog(TreeNode selectedNode)
        {
            InitializeComponent();
            // The window is its own DataContext, so XAML bindings resolve against SelectionTitle,
            // SelectionType and ChildrenDescription.
            this.DataContext = this;
            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            this.Owner = System.Windows.Application.Current.MainWindow;

            SelectionTitle = selectedNode.Text;
            SelectionType = selectedNode.ImageKey;
            // For example, 1 child gives "1 child.", 0 gives "0 children." and 3 gives "3
            // children.".
            ChildrenDescription = GetChildrenDescription(selectedNode.Nodes.Count);

        }
        #endregion

        #region Instance variables

        private DeleteActionTypes _action;
        private string _selectionTitle = "No title";
        private string _selectionType = "lesson/group";
        private string _childrenDescription = "";

        #endregion

        #region Event handlers

        private void OnDeleteClick(object sender, RoutedEventArgs e)
        {
            // If neither radio button is checked, _action keeps its default value StoryboardOnly
            // (0).
            if (rbDeleteParentdOnly.IsChecked.GetValueOrDefault())
                _action = DeleteActionTypes.StoryboardOnly;
            else if (rbDeleteChildren.IsChecked.GetValueOrDefault())
                _action = DeleteActionTypes.ParentAndChildren;

            // Close runs whether or not setting DialogResult succeeded.
            try
            {
                DialogResult = true;
            }
            catch
            {
                // May fail if not shown as dialog
            }
            Close();
        }

        #endregion

        #region Protected methods

        private string GetChildrenDescription(int count)
        {
            if (count == 1)
                return "1 child.";
            else
                return string.Format("{0} children.", count);
        }

        #endregion

        #region Public properties

        /// <summary>
        /// Read-only, and meaningful only after the Delete button was clicked.
        /// </summary>
        public DeleteActionTypes Action
        {
            get { return _action; }
        }

        public string SelectionType
        {
            get { return _selectionType; }
            set { _selectionType = value; }
        }

        public string SelectionTitle
        {
            get { return _selectionTitle; }
            set { _selectionTitle = value; }
        }

        public string ChildrenDescription
        {
            get { return _childrenDescription; }
            set { _childrenDescription = value; }
        }

        /// <summary>
        /// ParentOnly shares the value 0 with StoryboardOnly, so the two compare equal and are
        /// interchangeable.
        /// </summary>
        public enum DeleteActionTypes
        {
            StoryboardOnly,
            ParentOnly = StoryboardOnly,
            ParentAndChildren
        }
        #endregion

    }
}
