/*
 * Shows a choice between converting a legacy project database, opening it unconverted, or
 * cancelling, and exposes the pick as Choice. Both buttons go through the private Close overload,
 * which stores the choice, sets DialogResult to true and closes. Closing the window any other way
 * leaves Choice at Cancel. A non-empty copy name replaces the warning and checkbox text with
 * wording that names that backup.
 */
using System;
using System.Windows;

namespace ImpressionScribe.Dialogs
{
	/// <summary>
	/// Asks the user whether to convert a legacy project database, open it without converting, or cancel.
	/// </summary>
	public partial class LegacyConversionDialog : Window
	{
		public enum Choices
		{
			Cancel,
			OpenWithoutConverting,
			Convert
		}

		public Choices Choice { get; private set; } = Choices.Cancel;

		public LegacyConversionDialog(Window owner = null, string legacyCopyName = null)
		{
			WindowStartupLocation = WindowStartupLocation.CenterOwner;
			InitializeComponent();

			if (owner != null)
				Owner = owner;

			if (!string.IsNullOrEmpty(legacyCopyName))
			{
				txtWarning.Text = "Conversion changes the database itself. After conversion, the Impression CCT can no longer open this project. " +
								  "Scribe first saves a copy of the original as " + legacyCopyName + " in the project folder.";
				chkConfirmBackup.Content = "I understand the Impression CCT can no longer open this project after conversion";
			}
		}

		private void OnConvertClick(object sender, RoutedEventArgs e)
		{
			Close(Choices.Convert);
		}

		private void OnOpenWithoutConvertingClick(object sender, RoutedEventArgs e)
		{
			Close(Choices.OpenWithoutConverting);
		}

		private void Close(Choices choice)
		{
			Choice = choice;

			try
			{
				// Setting DialogResult throws when the window was not shown with ShowDialog; the
				// message is shown and the window still closes.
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
