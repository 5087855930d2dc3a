using System;
using System.Windows;

namespace ImpressionScribe.Dialogs
{
	/// <summary>
	/// Warns the user before removing a lesson lock and asks for confirmation.
	/// </summary>
	public partial class LessonLockedDialog : Window
	{
		public LessonLockedDialog(Window owner = null)
		{
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			InitializeComponent();

			if (owner != null)
				Owner = owner;
		}

		private void OnContinueClick(object sender, RoutedEventArgs e)
		{
			try
			{
				// DialogResult can only be set on a modal window; the catch keeps Close reachable
				// when it was opened with Show.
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
