/*
 * Asks for a new storyboard type title and validates it as the user types, exposing TitleIsValid
 * for binding. On Create it compares the title case-insensitively against every registered
 * layout's storyboard type. On a clash it asks before accepting, since proceeding replaces that
 * type. Accepting sets DialogResult, which closes the modal window; the caller then reads
 * NewStoryboardTitle and Category.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Collections.Generic;
using System.Text.RegularExpressions;

using Impression.Persistence;
using Impression.Editors.DataEditors;

namespace ImpressionScribe.Dialogs
{
	public partial class NewStoryboardLayoutPrompt : Window, INotifyPropertyChanged
	{
		public NewStoryboardLayoutPrompt(Window owner)
		{
			InitializeComponent();
			this.DataContext = this;
			Owner = owner;
			WindowStartupLocation = WindowStartupLocation.CenterOwner;

			StoryboardTitle.Focus();
		}

		private string _newStoryboardTitle = string.Empty;
		public string NewStoryboardTitle
		{
			get { return _newStoryboardTitle; }
			set
			{
				_newStoryboardTitle = value;
				// Notifies TitleIsValid rather than the title itself, because validity is
				// recomputed from this value on each read.
				NotifyPropertyChanged("TitleIsValid");
			}
		}

		private StoryboardCategories _category;
		public StoryboardCategories Category
		{
			get { return _category; }
			set
			{
				_category = value;
				NotifyPropertyChanged("Category");
			}
		}

		private string _message = string.Empty;
		public string Message
		{
			get { return _message; }
			private set
			{
				_message = value;
				NotifyPropertyChanged("Message");
			}
		}

		private const string STORYBOARD_EXISTS_MESSAGE = "The title you have entered already exists in this project.  If you choose to proceed, the Storyboard Type will be replaced.  Select OK to proceed or Select Cancel to enter a different title.";
		private const string INVALID_STORYBOARD_TITLE_MESSAGE = "";
		public bool TitleIsValid
		{
			get
			{
				return _titleIsValid();
			}
		}


		#region INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;
		protected void NotifyPropertyChanged(string info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}
		#endregion

		private void OnCreateClick(object sender, RoutedEventArgs e)
		{
			// Works on a copy of the layout list; a title such as "Quiz" clashes with an existing
			// "quiz" type.
			foreach (LayoutDefinition l in new List<LayoutDefinition>(LayoutManager.Layouts._layouts))
			{
				if (_newStoryboardTitle.ToLower() == l.StoryboardType.ToLower())
				{
					// Cancel returns without a result, leaving the dialog open so a different
					// title can be entered.
					if (MessageBox.Show(STORYBOARD_EXISTS_MESSAGE, "Overwrite Storyboard Type", MessageBoxButton.OKCancel, MessageBoxImage.Warning) == MessageBoxResult.OK)
					{
						try
						{
							DialogResult = true;
						}
						catch (System.Exception ex)
						{
							MessageBox.Show(ex.Message, " Error");
						}
						return;
					}
					else return;
				}
			}
			try
			{
				DialogResult = true;
			}
			catch (System.Exception ex)
			{
				MessageBox.Show(ex.Message, " Error");
			}
		}

		private bool _titleIsValid()
		{
			// Rejects empty or whitespace-only titles and any leading whitespace; with the pattern
			// below, "Drag-Drop 2" passes but "Quiz_1" fails.
			if (string.IsNullOrWhiteSpace(_newStoryboardTitle))
				return false;
			if (string.IsNullOrWhiteSpace(_newStoryboardTitle[0].ToString()))
				return false;
			Regex digitAndSpaces = new Regex("^[-a-zA-Z0-9 ]*$");	// allow only alphanumerics, hyphens and spaces
			return digitAndSpaces.IsMatch(_newStoryboardTitle);
		}
	}
}
