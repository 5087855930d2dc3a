/*
 * Collects a title and identifier for a group, prefilled from an existing description when one is
 * passed. Its properties read the two text boxes directly, and every text change raises a
 * notification for AllFieldsPopulated so bindings to it are re-evaluated. OK sets DialogResult to
 * true and closes.
 */
using System;
using System.Windows;
using System.ComponentModel;

using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
	public partial class NewGroupDialog : Window, INotifyPropertyChanged
	{
		public NewGroupDialog(LessonDescription groupDescription = null)
		{
			// Init
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			Owner = Application.Current.MainWindow;
			InitializeComponent();
			DataContext = this;

			if (groupDescription != null)
			{
				txtGroupTitle.Text = groupDescription.Title;
				txtGroupId.Text = groupDescription.Identifier;
			}
		}

		public string GroupTitle
		{
			get { return txtGroupTitle.Text; }
		}
		public string GroupIdentifier
		{
			get { return txtGroupId.Text; }
		}
		public bool AllFieldsPopulated
		{
			get
			{
				// True only when both boxes hold at least one character; whitespace counts, so a
				// single space in each is enough.
				return (!string.IsNullOrEmpty(txtGroupTitle.Text) && !string.IsNullOrEmpty(txtGroupId.Text));
			}
		}

		// INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;

		#region Protected Methods
		protected void NotifyPropertyChanged(String info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}
		#endregion


		private void OnTextChanged(object sender, RoutedEventArgs e)
		{
			NotifyPropertyChanged("AllFieldsPopulated");
		}
		private void OnOkClick(object sender, RoutedEventArgs e)
		{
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
