/*
 * A reusable path field with a browse button. The FilePath dependency property holds the chosen
 * path, and every change to its value, whether it comes from a dialog, typed text or a binding,
 * raises FileSelected through the property's change callback. Browsing shows a save dialog when
 * IsSaveDialog is true. Otherwise it shows an open dialog rooted in the active lesson's media
 * path, resolved through a Detokenizer, and stops with a message when that folder does not exist.
 * Typed text reaches FilePath through a debounce dispatcher rather than on each key.
 * AllowMissingFilename and IsSaveDialog are plain CLR properties, so they cannot be binding
 * targets and are read only when a dialog is built.
 */
using Microsoft.Win32;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;
using Impression.Persistence;

namespace ReportGenerator.UserControls
{
    /// <summary>
    /// Interaction logic for FilePicker.xaml
    /// </summary>
    public partial class FilePicker : UserControl, INotifyPropertyChanged
    {
        #region Events
        /// <summary>
        /// Raised by Notify whenever the FilePath value changes, with empty arguments, so listeners
        /// read FilePath themselves.
        /// </summary>
        public event EventHandler FileSelected;
        #endregion

        #region Fields
        private bool _allowMissingFilename;
        private bool _isSaveDialog;
        /// <summary>
        /// There is one dispatcher per control, so successive key events from the same text box
        /// share one pending debounce.
        /// </summary>
        DebounceDispatcher _debounceTimer = new DebounceDispatcher();
        #endregion

        #region Construction
        public FilePicker()
        {
            InitializeComponent();
            (this.Content as FrameworkElement).DataContext = this;
        }
        #endregion

        #region Interaction
        private void OnBrowseButtonClick(object sender, RoutedEventArgs e)
        {
            if (IsSaveDialog)
            {
                var sf = new SaveFileDialog
                {
                    Filter = Filter,
                    CheckFileExists = !_allowMissingFilename
                };

                if (sf.ShowDialog() == true)
                {
                    FilePath = sf.FileName; 
                }
            }
            else
            {
                // With no active lesson, an empty collection named "properties" is used and the
                // media path falls back to an empty string, which then fails the Directory.Exists
                // check below.
                var detokenizer = new Detokenizer(ConnectionInformation.CoreInfo.ActiveLesson?.Tokens ?? new PersistedPropertiesCollection("properties"));

                string mediaPath = detokenizer.DetokenizeString(ConnectionInformation.CoreInfo.ActiveLesson?.MediaPath ?? "");

                if (System.IO.Directory.Exists(mediaPath) == false)
                {
                    MessageBox.Show("No valid media path found.");
                    return;
                }

                // Path.Combine returns FilePath unchanged when it is already rooted, so both
                // absolute and media-relative values resolve; for example, media "D:\Media" and
                // "img\a.png" give "D:\Media\img\a.png".
                string combinedPath = System.IO.Path.Combine(mediaPath, FilePath);

                string initialDir = string.Empty;
                // The dialog opens in the current file's folder only when FilePath is set and that
                // file exists; otherwise it starts at the media root.
                if (string.IsNullOrEmpty(FilePath) == false && System.IO.File.Exists(combinedPath) == true && string.IsNullOrEmpty(System.IO.Path.GetDirectoryName(combinedPath)) == false)
                {
                    initialDir = System.IO.Path.GetDirectoryName(combinedPath);
                }
                else
                {
                    initialDir = mediaPath;
                }

                var sf = new OpenFileDialog
                {
                    Filter = Filter,
                    InitialDirectory = initialDir,
                    CheckFileExists = !_allowMissingFilename
                };

                if (sf.ShowDialog() == true)
                {
                    // The dialog returns a full path, so FilePath holds an absolute path after
                    // browsing even if it held a relative one before.
                    FilePath = sf.FileName;
                }
            }
        }

        public string Filter
        {
            get { return (string)GetValue(FilterProperty); }
            set { SetValue(FilterProperty, value); }
        }

        public string FilePath
        {
            get { return (string)GetValue(FilePathProperty); }
            set { SetValue(FilePathProperty, value); }
        }

        public bool AllowMissingFilename
        {
            get { return _allowMissingFilename; }
            set { _allowMissingFilename = value; }
        }

        public bool IsSaveDialog
        {
            get { return _isSaveDialog; }
            set { _isSaveDialog = value; }
        }

        #region INotifyPropertyChanged Implementation
        public event PropertyChangedEventHandler PropertyChanged;

        protected void NotifyPropertyChanged(string info)
        {
            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(info));
            }
        }
        #endregion
        #endregion

        #region Implementation
        public static readonly DependencyProperty FilterProperty =
        DependencyProperty.Register("Filter", typeof(string), typeof(FilePicker),
              new PropertyMetadata(""));

        public static readonly DependencyProperty FilePathProperty =
        DependencyProperty.Register("FilePath", typeof(string), typeof(FilePicker),
              new FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, (o, e) => ((FilePicker)o).Notify()));

        private static void OnSetFile(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            FilePicker fp = d as FilePicker;
            string s = e.NewValue as string;

            fp.Notify();
        }

        public void OnFilePathTextChanged(object sender, KeyEventArgs e)
        {
            // Each key event hands the update to the debounce dispatcher with 300 and
            // ApplicationIdle priority instead of copying the text at once; any exception thrown
            // while setting FilePath is shown in a message box rather than escaping the callback.
            _debounceTimer.Debounce(300, p =>
            {
              try
              {
                  FilePath = txtFilePath.Text;
              }
              catch (Exception ex)
              {
                  MessageBox.Show(ex.Message);
              }
            }, null, System.Windows.Threading.DispatcherPriority.ApplicationIdle);
        }

        private void Notify()
        {
            if (FileSelected != null)
            {
                FileSelected(this, EventArgs.Empty);
            }
        }
        #endregion
    }
}
