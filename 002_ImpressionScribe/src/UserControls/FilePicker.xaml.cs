using System;
using System.ComponentModel;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace ImpressionScribe.UserControls
{
	/// <summary>
	/// Filepicker
	/// </summary>
	public partial class FilePicker : UserControl, INotifyPropertyChanged
	{

		bool _allowMissingFilename;
		private DebounceDispatcher _debounceTimer = new DebounceDispatcher();

		/// <summary>
		/// fires when a new file is selected
		/// </summary>
		public event EventHandler FileSelected;

		/// <summary>
		/// default constructor
		/// </summary>
		public FilePicker()
		{
			// The XAML binds the textbox to FilePath on this control, so the root element's
			// DataContext is set to the control itself rather than inherited from the host.
			InitializeComponent();
			(Content as FrameworkElement).DataContext = this;
		}

		/// <summary>
		/// this function opens up a file dialog
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void OnBrowseButtonClick(object sender, RoutedEventArgs e)
		{
			string initialDirectory = GetInitialDirectory();
			string currentFilename = GetCurrentFilename(initialDirectory);

			if (IsSaveDialog)
			{
				// CheckFileExists follows AllowMissingFilename for both dialog kinds; with it
				// false the user may type a file name that does not exist yet.
				Microsoft.Win32.SaveFileDialog saveFileDialog = new Microsoft.Win32.SaveFileDialog
				{
					Filter = Filter,
					CheckFileExists = !_allowMissingFilename,
					InitialDirectory = initialDirectory,
					FileName = currentFilename
				};
				if (saveFileDialog.ShowDialog() == true)
				{
					FilePath = saveFileDialog.FileName;
				}
			}
			else
			{
				Microsoft.Win32.OpenFileDialog openFileDialog = new Microsoft.Win32.OpenFileDialog
				{
					Filter = Filter,
					CheckFileExists = !_allowMissingFilename,
					InitialDirectory = initialDirectory,
					FileName = currentFilename
				};
				if (openFileDialog.ShowDialog() == true)
				{
					FilePath = openFileDialog.FileName;
				}
			}
		}

		/// <summary>
		/// Returns an existing directory that can be used as the initial folder for the dialog.
		/// </summary>
		/// <returns></returns>
		private string GetInitialDirectory()
		{
			if (!string.IsNullOrWhiteSpace(InitialDirectory) && Directory.Exists(InitialDirectory))
			{
				return InitialDirectory;
			}

			try
			{
				// Tokens are resolved first so the folder check runs against a real path; if that
				// fails the raw FilePath is used.
				string detokenizedPath = GetDetokenizedFilePath();
				string folderPath = Path.GetDirectoryName(detokenizedPath);

				if (!string.IsNullOrWhiteSpace(folderPath) && Directory.Exists(folderPath))
				{
					return folderPath;
				}
			}
			catch
			{
				// Ignore invalid paths and use the fallback below.
			}

			// Final fallback when neither InitialDirectory nor the folder of the current path
			// exists, so the dialog always starts in an existing folder.
			return AppDomain.CurrentDomain.BaseDirectory;
		}

		/// <summary>
		/// Returns the current filename only when it lives inside the initial directory.
		/// This avoids passing an invalid FileName to OpenFileDialog.
		/// </summary>
		/// <param name="initialDirectory">The directory selected for the dialog.</param>
		/// <returns></returns>
		private string GetCurrentFilename(string initialDirectory)
		{
			try
			{
				string detokenizedPath = GetDetokenizedFilePath();
				string currentFolder = Path.GetDirectoryName(detokenizedPath);

				// Both sides are made full and stripped of a trailing backslash so that "C:\Docs\"
				// and "C:\Docs" compare equal, ignoring case.
				if (!string.IsNullOrWhiteSpace(currentFolder) &&
					string.Equals(Path.GetFullPath(currentFolder).TrimEnd('\\'), Path.GetFullPath(initialDirectory).TrimEnd('\\'), StringComparison.OrdinalIgnoreCase))
				{
					return Path.GetFileName(detokenizedPath);
				}
			}
			catch
			{
				// Ignore invalid paths and let the file dialog use its default filename.
			}

			// An empty name lets the dialog open with no preselected file, for example when the
			// current path points outside the chosen start folder.
			return string.Empty;
		}

		/// <summary>
		/// Converts a path containing tokens into a usable absolute path for dialogs.
		/// </summary>
		/// <returns></returns>
		private string GetDetokenizedFilePath()
		{
			// An empty or whitespace path never reaches DetokenizePath, so callers get an empty
			// string and Path.GetDirectoryName sees no spaces-only input.
			if (string.IsNullOrWhiteSpace(FilePath))
			{
				return string.Empty;
			}

			try
			{
				return HelperFunctions.DetokenizePath(FilePath);
			}
			catch
			{
				// If token resolution throws, the raw text is passed on and the callers' own try
				// blocks deal with it if it is not a valid path.
				return FilePath;
			}
		}

		/// <summary>
		/// Dependency Property holding the Filter for the OpenDialog
		/// </summary>
		public static readonly DependencyProperty FilterProperty =
		DependencyProperty.Register("Filter", typeof(string),
		typeof(FilePicker), new PropertyMetadata(""));

		/// <summary>
		/// Filter value for the OpenDialog
		/// </summary>
		public string Filter
		{
			get { return (string)GetValue(FilterProperty); }
			set { SetValue(FilterProperty, value); }
		}


		/// <summary>
		/// Dependency property holding the FilePath binding
		/// </summary>
		public static readonly DependencyProperty FilePathProperty =
		DependencyProperty.Register("FilePath", typeof(string),
		typeof(FilePicker),
		new FrameworkPropertyMetadata(
			"",
			FrameworkPropertyMetadataOptions.AffectsRender,
			new PropertyChangedCallback((o, e) => { (o as FilePicker).Notify(); }
			)));

		/// <summary>
		/// FilePath value
		/// </summary>
		public string FilePath
		{
			get { return (string)GetValue(FilePathProperty); }
			set { SetValue(FilePathProperty, value); }
		}

		/// <summary>
		/// Dependency property that is bound to the InitialDirectory property
		/// </summary>
		public static readonly DependencyProperty InitialDirectoryProperty =
		DependencyProperty.Register("InitialDirectory", typeof(string),
		typeof(FilePicker),
		new FrameworkPropertyMetadata(null,
				(PropertyChangedCallback)null));

		/// <summary>
		/// Initial directory value
		/// </summary>
		public string InitialDirectory
		{
			get { return (string)GetValue(InitialDirectoryProperty); }
			set { SetValue(InitialDirectoryProperty, value); }
		}

		/// <summary>
		/// should the textbox allow missing filenames? True if it does allow missing filenames
		/// </summary>
		public bool AllowMissingFilename
		{
			get { return _allowMissingFilename; }
			set { _allowMissingFilename = value; }
		}

		bool _isSaveDialog;

		/// <summary>
		/// is this a save dialog?
		/// </summary>
		public bool IsSaveDialog
		{
			get { return _isSaveDialog; }
			set { _isSaveDialog = value; }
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

		private static void OnSetFile(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			FilePicker uc = d as FilePicker;
			uc.Notify();
		}

		/// <summary>
		/// This function triggers when the text in the textbox changes
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		public void OnFilePathTextChanged(object sender, KeyEventArgs e)
		{
			// Each key press restarts a 300 ms wait, so FilePath, and with it FileSelected,
			// changes once after typing pauses instead of on every key.
			_debounceTimer.Debounce(300, (p) =>
			{
				try
				{
					// Setting FilePath fires FileSelected through the property callback, so a
					// handler exception lands here and is shown to the user.
					FilePath = txtFilePath.Text;
				}
				catch (Exception ex)
				{
					Xceed.Wpf.Toolkit.MessageBox.Show(ex.Message);
				}
			});
		}

		/// <summary>
		/// This function raises the FileSelected event
		/// </summary>
		private void Notify()
		{
			if (FileSelected != null)
			{
				FileSelected(this, EventArgs.Empty);
			}
		}
	}

}
