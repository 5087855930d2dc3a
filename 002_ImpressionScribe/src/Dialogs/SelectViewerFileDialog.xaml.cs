/*
 * Lets the user pick a viewer template file, preselecting "Standard Viewer.zip" from a shared
 * application-data folder when that file exists. The file picker reports a choice through
 * OnFileSelected, which updates FilePath. FilePath's setter also signals HasValidPath so bindings
 * on it update, and Select closes the window with DialogResult true.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Windows;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for SelectViewerFileDialog.xaml
    /// </summary>
    public partial class SelectViewerFileDialog : Window, INotifyPropertyChanged
    {
        private string _filePath = string.Empty;

        public SelectViewerFileDialog()
        {
            InitializeComponent();
            this.DataContext = this;
            // CommonApplicationData is the machine-wide data folder shared by all users, not a
            // per-user one.
            string viewerTemplatesPath = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Sybemex", "Impression", "Scribe", "Viewer Templates");
            this.ViewerFilePicker.InitialDirectory = viewerTemplatesPath;
            string defaultViewerPath = Path.Combine(viewerTemplatesPath, "Standard Viewer.zip");
            // The file is preselected only when it exists; otherwise FilePath stays empty and
            // HasValidPath is false.
            if (File.Exists(defaultViewerPath))
            {
                this.ViewerFilePicker.FilePath = defaultViewerPath;
                FilePath = defaultViewerPath;
            }
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = System.Windows.Application.Current.MainWindow;
        }

        public string FilePath {
            get => _filePath;
            set
            {
                _filePath = value;
                NotifyPropertyChanged(nameof(FilePath));
                // HasValidPath is computed with no field of its own, so it has to be signalled
                // whenever the path changes.
                NotifyPropertyChanged(nameof(HasValidPath));
            }
        }

        /// <summary>
        /// Checks the disk on every read, so a file deleted after being chosen makes it false the
        /// next time it is read.
        /// </summary>
        public bool HasValidPath => _filePath != string.Empty && File.Exists(_filePath);

        public event PropertyChangedEventHandler PropertyChanged;
        protected void NotifyPropertyChanged(string info)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));
        }

        #region Control Events
        private void OnSelectClick(object sender, RoutedEventArgs e)
        {
            try
            {
                // Setting DialogResult throws unless the window was opened with ShowDialog; the
                // error is shown and the window still closes.
                DialogResult = true;
            }
            catch (Exception ex) { System.Windows.MessageBox.Show(ex.Message, " Error"); }
            Close();
        }

        private void OnFileSelected(object sender, EventArgs e)
        {
            this.FilePath = ((ImpressionScribe.UserControls.FilePicker)sender).FilePath;
        }
        #endregion
    }
}
