/*
 * Collects a title and identifier for a lesson, optionally prefilled from an existing description,
 * and reports through AllFieldsPopulated whether both are filled so the bound view can react as
 * the user types.
 */
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

using Impression.Persistence;

namespace ImpressionScribe.Dialogs
{
	public partial class NewLessonDialog : Window, INotifyPropertyChanged
	{
		public NewLessonDialog(LessonDescription lessonDescription = null)
		{
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			// set the owner window
			Owner = Application.Current.MainWindow;

			InitializeComponent();
			this.DataContext = this;

			if (lessonDescription != null)
			{
				txtLessonTitle.Text = lessonDescription.Title;
				txtLessonId.Text = lessonDescription.Identifier;
			}
		}

		public string LessonTitle
		{
			get { return txtLessonTitle.Text; }
		}

		public string LessonIdentifier
		{
			get { return txtLessonId.Text; }
		}

		/// <summary>
		/// True only when both boxes hold at least one character; whitespace alone counts as
		/// filled.
		/// </summary>
		public bool AllFieldsPopulated
		{
			get
			{
				return !string.IsNullOrEmpty(txtLessonTitle.Text) &&
					   !string.IsNullOrEmpty(txtLessonId.Text);
			}
		}

		#region INotifyPropertyChanged
		public event PropertyChangedEventHandler PropertyChanged;
		protected void NotifyPropertyChanged(string info)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
		}
		#endregion

		private void OnTextChanged(object sender, RoutedEventArgs e)
		{
			// Raised on each text edit because AllFieldsPopulated reads the boxes directly and has
			// no setter to notify on its own.
			NotifyPropertyChanged("AllFieldsPopulated");
		}

		private void OnOkClick(object sender, RoutedEventArgs e)
		{
			try
			{
				DialogResult = true;
			}
			catch (System.Exception ex)
			{
				MessageBox.Show(ex.Message, " Error");
			}
			Close();
		}
	}
}
