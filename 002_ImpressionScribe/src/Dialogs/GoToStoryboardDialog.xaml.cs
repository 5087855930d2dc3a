/*
 * Lets the user type text and jump to the next storyboard in the lesson whose title, or also
 * identifier when the project enables it, contains that text. Each Goto click records the text in
 * the shared search history and then searches forward from the current storyboard through the
 * merged lesson maps. If that finds nothing, it makes a second pass from the start of a map
 * resolved from the same position. A match becomes the current storyboard in the shared state. The
 * dialog stays open, so repeated clicks step through successive matches.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Collections.ObjectModel;
using System.ComponentModel;

using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
	public partial class GoToStoryboardDialog : Window, INotifyPropertyChanged
	{
		/// <summary>
		/// Read once when the dialog is created, from the project's general properties, defaulting
		/// to false when the flag is absent; it decides both the hint text and whether identifiers
		/// are searched.
		/// </summary>
		protected bool SupportsIdentifier = StateData.ProjectProps.GetPPC("general", new PersistedPropertiesCollection("properties")).GetBoolean("SupportsIdentifier", false);
		public GoToStoryboardDialog()
		{
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			// set the owner window
			Owner = Application.Current.MainWindow;

			InitializeComponent();
			this.DataContext = this;

			tbDescription.Text = this.SupportsIdentifier ? "(searching titles & identifiers)" : "(searching titles)";
			cboSearchText.Loaded += (object o, RoutedEventArgs args) => { cboSearchText.Focus(); };
		}

		public ObservableCollection<string> PreviousSearches
		{
			get { return ImpressionScribe.StateData.PreviousGotoSearches; }
		}

		#region INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;
		protected void NotifyPropertyChanged(string info)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}
		#endregion

		#region OnClick Methods
		private void OnGotoClick(object sender, RoutedEventArgs e)
		{
			// New text goes to the front of the history; text already there keeps its place.
			if (!PreviousSearches.Contains(cboSearchText.Text))
				PreviousSearches.Insert(0, cboSearchText.Text);

			GotoNextStoryboard(cboSearchText.Text);
		}

		private void OnCancelClick(object sender, RoutedEventArgs e)
		{
			Close();
		}
		#endregion

		private void GotoNextStoryboard(string searchText)
		{
			var storyboards = ImpressionScribe.StateData.Lesson.Storyboards;
			var fullMap = new LessonMap("gotoSBMap");
			foreach (LessonMap map in ImpressionScribe.StateData.Lesson.Maps)
				fullMap.Append(map);

			Storyboard sb = ImpressionScribe.StateData.Storyboard;		// get current location (default to first storyboard in lesson)
			if (sb == null)
			{
				// With nothing selected and no maps, the search ends silently without any message.
				if (fullMap.Length == 0)
					return;
				sb = fullMap.FirstStoryboard(storyboards);
			}
			LessonMap map1 = fullMap.GetMapFromLocation(new LocationData(sb.SBID, "_lastStoryboard", ""), sb);	// The map of the lesson
			Storyboard foundSb = map1.NextLinearOf(sb, storyboards);		// Get next storyboard of the current storyboard in that map
			while (foundSb != null)
			{
				// check for a match
				if (IsMatch(foundSb, searchText, SupportsIdentifier))
				{
					ImpressionScribe.StateData.Storyboard = foundSb;
					return;
				}
				foundSb = map1.NextLinearOf(foundSb, storyboards);
			}

			// if not found, move to the next map and find the next _first_ storyboard
			map1 = fullMap.GetMapFromLocation(new LocationData("_firstStoryboard", sb.SBID, ""), sb);
			// The starting storyboard is taken out of this map so the second pass does not stop on
			// it.
			map1.Remove(sb, false);
			foundSb = map1.FirstStoryboard(storyboards);
			while (foundSb != null)
			{
				if (IsMatch(foundSb, searchText, SupportsIdentifier))
				{
					ImpressionScribe.StateData.Storyboard = foundSb;
					return;
				}
				foundSb = map1.NextLinearOf(foundSb, storyboards);
			}

			// with nothing selected, the starting storyboard itself may be the match
			if (ImpressionScribe.StateData.Storyboard == null && IsMatch(sb, searchText, SupportsIdentifier))
			{
				ImpressionScribe.StateData.Storyboard = sb;
				return;
			}

			// "No more occurrences found." means the current storyboard matches but no other does;
			// otherwise nothing matches at all.
			MessageBox.Show(IsMatch(sb, searchText, SupportsIdentifier) ? "No more occurrences found." : "Not found.", "Goto Storyboard", MessageBoxButton.OK, MessageBoxImage.Information);
		}

		private bool IsMatch(Storyboard sb, string searchText, bool checkIdentifier)
		{
			// Case-insensitive substring test under the current culture, so "intro" matches the
			// title "Course Introduction"; an empty search text matches every storyboard.
			if (sb.Title.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) >= 0)
				return true;

			if (checkIdentifier && sb.Identifier.IndexOf(searchText, StringComparison.CurrentCultureIgnoreCase) >= 0)
				return true;

			return false;
		}
	}
}
