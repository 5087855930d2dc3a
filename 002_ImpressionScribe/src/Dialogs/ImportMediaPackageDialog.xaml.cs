using System;
using System.ComponentModel;
using System.IO;
using System.IO.Compression;
using System.Threading.Tasks;
using System.Windows;
using Microsoft.Win32;
using Impression.Components;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Imports a media package (a .zip or .oam archive) into a folder of its own under the
    /// project's media path, where a storyboard's Media Package property can name it.
    /// </summary>
    public partial class ImportMediaPackageDialog : Window, INotifyPropertyChanged
    {
        private string _packageFile = "";
        private string _folderName = "";
        private string _status = "";
        private bool _overwrite;

        public ImportMediaPackageDialog()
        {
            InitializeComponent();
            DataContext = this;
            Owner = Application.Current.MainWindow;

            // The media path may hold tokens; it is resolved against the open project.
            if (StateData.Database != null)
                MediaFolder = new Detokenizer(StateData.Database).DetokenizePath(ProjectProperties.Media.GetString("MediaPath", String.Empty));
            if (String.IsNullOrWhiteSpace(MediaFolder))
                Status = "Media path is not set. Set the media path in Project Settings first.";
        }

        public string MediaFolder { get; private set; }

        public string PackageFile
        {
            get { return _packageFile; }
            set
            {
                _packageFile = value ?? "";
                NotifyPropertyChanged("PackageFile");
                // The folder name follows the package's file name until the user types another.
                FolderName = Path.GetFileNameWithoutExtension(_packageFile);
            }
        }

        public string FolderName { get { return _folderName; } set { _folderName = value ?? ""; NotifyPropertyChanged("FolderName"); } }

        public bool Overwrite { get { return _overwrite; } set { _overwrite = value; NotifyPropertyChanged("Overwrite"); } }

        public string Status { get { return _status; } set { _status = value; NotifyPropertyChanged("Status"); } }

        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(info));

        private void OnBrowseClick(object sender, RoutedEventArgs e)
        {
            var dlg = new OpenFileDialog() { Filter = "package formats (*.zip,*.oam)|*.zip;*.oam|All files (*.*)|*.*", CheckFileExists = true };
            if (Directory.Exists(Properties.Settings.Default.LastAssetFolder))
                dlg.InitialDirectory = Properties.Settings.Default.LastAssetFolder;

            if (dlg.ShowDialog(this) == true)
            {
                PackageFile = dlg.FileName;
                Properties.Settings.Default.LastAssetFolder = Path.GetDirectoryName(dlg.FileName);
                Properties.Settings.Default.Save();
            }
        }

        private async void OnImportClick(object sender, RoutedEventArgs e)
        {
            if (String.IsNullOrWhiteSpace(MediaFolder))
            {
                Status = "Media path is not set. Set the media path in Project Settings first.";
                return;
            }
            if (!File.Exists(PackageFile))
            {
                Status = "Choose the package file to import.";
                return;
            }
            if (String.IsNullOrWhiteSpace(FolderName) || FolderName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
            {
                Status = "Enter a valid folder name for the package.";
                return;
            }

            string destination = Path.Combine(MediaFolder, FolderName);
            string package = PackageFile;
            bool overwrite = Overwrite;
            btnImport.IsEnabled = false;
            Status = "Importing " + Path.GetFileName(package) + "...";
            try
            {
                // Extraction runs off the UI thread; a large package keeps the window responsive.
                await Task.Run(() =>
                {
                    using (ZipArchive archive = ZipFile.OpenRead(package))
                        ZipArchiveExtensions.ExtractToDirectory(archive, destination, overwrite);
                });
                Status = "Package imported to " + destination + ".";
            }
            catch (Exception ex)
            {
                Status = "Import failed.";
                MessageBox.Show(this, "Could not import the media package.\n\nError: " + ex.Message, "Import Error", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            finally
            {
                btnImport.IsEnabled = true;
            }
        }

        private void OnCloseClick(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
