/*
 * Asks whether deleting a storyboard from the map editor should take only it or its children too,
 * showing its title and child count through bindings to the dialog itself. Delete reads the radio
 * buttons into Action, sets DialogResult to true and closes.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.Dialogs
{
	/// <summary>
	/// Interaction logic for MapEditorDeleteDialog.xaml
	/// </summary>
	public partial class MapEditorDeleteDialog : Window
	{
		private string _storyboardTitle = "No title";
		private int _childNum;
		public enum DeleteActionTypes { StoryboardOnly, StoryboardAndChildren }
		private DeleteActionTypes _action;

		public MapEditorDeleteDialog(TreeViewStoryboard selectedStoryboard)
		{
			// Init
			InitializeComponent();
			DataContext = this;

			// Window Location
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			Owner = Application.Current.MainWindow;

			// Action
			StoryboardTitle = selectedStoryboard.Title;
			ChildNum = selectedStoryboard.ChildCount;

			// Preselects storyboard-only, so pressing Delete without changing the buttons removes
			// only the storyboard.
			rbDeleteStoryboardOnly.IsChecked = true;
		}
		public DeleteActionTypes Action { get { return _action; } }
		public string StoryboardTitle { get { return _storyboardTitle; } set { _storyboardTitle = value; } }
		public int ChildNum { get { return _childNum; } set { _childNum = value; } }

		private void OnDeleteClick(object sender, RoutedEventArgs e)
		{
			// If neither button is checked, _action keeps its current value, which starts as
			// StoryboardOnly, the enum's first member.
			if (rbDeleteStoryboardOnly.IsChecked.GetValueOrDefault())
				_action = DeleteActionTypes.StoryboardOnly;
			else if (rbDeleteChildren.IsChecked.GetValueOrDefault())
				_action = DeleteActionTypes.StoryboardAndChildren;

			try
			{
				DialogResult = true;
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, " Error");
			}

			Close();
		}
	}
}
