using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;

namespace ImpressionScribe.UserControls
{
    /// <summary>
    /// Folderpicker
    /// </summary>
	public partial class FolderPicker : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// default constructor
        /// </summary>
		public  FolderPicker()
		{
			// The XAML binds the textbox to FolderPath on this control, so the root element's
			// DataContext is the control itself.
			InitializeComponent();
			(Content as FrameworkElement).DataContext = this;
		}

        /// <summary>
        /// this function opens up a folder picker dialog
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
		void OnBrowseButtonClick(object sender, RoutedEventArgs e)
		{
			WK.Libraries.BetterFolderBrowserNS.BetterFolderBrowser betterFolderBrowserDialog = new WK.Libraries.BetterFolderBrowserNS.BetterFolderBrowser();
			betterFolderBrowserDialog.Title = "Select folders...";
			betterFolderBrowserDialog.RootFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop);

			string detokenizedFolderPath = GetDetokenizedFolderPath();
			// When the typed folder is missing, browsing starts at its nearest existing ancestor
			// instead.
			string existingFolderPath = GetExistingFolderOrParent(detokenizedFolderPath);

			if (!string.IsNullOrWhiteSpace(existingFolderPath))
			{
				// Desktop stays the start folder only when no ancestor of the current path exists.
				betterFolderBrowserDialog.RootFolder = existingFolderPath;
			}

			if (betterFolderBrowserDialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
			{
				// Writing the textbox raises TextChanged, which copies the choice into FolderPath.
				txtFolderPath.Text = betterFolderBrowserDialog.SelectedFolder;
			}
		}

		/// <summary>
		/// Converts the current folder path, including tokens, into a usable full path for dialogs.
		/// </summary>
		/// <returns></returns>
		private string GetDetokenizedFolderPath()
		{
			try
			{
				return HelperFunctions.DetokenizePath(FolderPath);
			}
			catch
			{
				return FolderPath;
			}
		}

		/// <summary>
		/// Returns the selected folder when it exists, otherwise falls back to the closest existing parent folder.
		/// </summary>
		/// <param name="folderPath">Folder path to validate.</param>
		/// <returns></returns>
		private string GetExistingFolderOrParent(string folderPath)
		{
			// Empty means "no usable folder", and the caller then keeps the Desktop default.
			if (string.IsNullOrWhiteSpace(folderPath))
			{
				return string.Empty;
			}

			try
			{
				DirectoryInfo folderInfo = new DirectoryInfo(folderPath);

				// Walks up one level at a time; Parent is null above the root, which ends the
				// loop.
				while (folderInfo != null)
				{
					if (folderInfo.Exists)
					{
						return folderInfo.FullName;
					}

					folderInfo = folderInfo.Parent;
				}
			}
			catch
			{
				// Ignore invalid paths and use the fallback from the caller.
			}

			return string.Empty;
		}

		/// <summary>
		/// This is the dependency property that holds the FolderPath
		/// </summary>
		public static readonly DependencyProperty FolderPathProperty =
		DependencyProperty.Register("FolderPath", typeof(string),
		typeof(FolderPicker),
		new PropertyMetadata((string)null,
				new PropertyChangedCallback(OnFolderPathPropertyChanged))
		);
        /// <summary>
        /// This property holds the folder path
        /// </summary>
		public string FolderPath
		{
			get { return (string)GetValue(FolderPathProperty); }
			set { SetValue(FolderPathProperty, value); }
		}

		private static void OnFolderPathPropertyChanged(
		DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
		}

        /// <summary>
        /// implementation of the inotify interface
        /// </summary>
		public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// method to notify the mvvm of a change
        /// </summary>
        /// <param name="info">info to relay to the bound datacontext</param>
		protected void NotifyPropertyChanged(String info)
		{
			if (PropertyChanged != null)
			{
				PropertyChanged(this, new PropertyChangedEventArgs(info));
			}
		}

        /// <summary>
        /// This function is called when the textvalue of the textbox changes
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
		private void OnFolderPathTextChanged(object sender, TextChangedEventArgs e)
		{
			// Runs on every text change with no delay, so FolderPath follows the textbox character
			// by character.
			FolderPath = txtFolderPath.Text;
		}
	}

}
