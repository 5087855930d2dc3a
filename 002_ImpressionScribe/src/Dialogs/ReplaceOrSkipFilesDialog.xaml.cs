/*
 * Asks what to do when files being moved between two directories already exist at the target. The
 * counts and both directory paths are shown through bindings to the window's own properties. Each
 * button stores its choice in OverwriteDecision and closes the window, and the caller reads that
 * value once the window has closed.
 */
using System.Windows;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for ReplaceOrSkipFilesDialog.xaml
    /// </summary>
    public partial class ReplaceOrSkipFilesDialog : Window
    {
        public int TotalMoving { get; set; }
        public int TotalDuplicates { get; set; }
        public string FromDirectory { get; set; }
        public string ToDirectory { get; set; }
        /// <summary>
        /// Starts as UserDecide, so closing the window without pressing a button yields that
        /// choice.
        /// </summary>
        public OverwriteDecisions OverwriteDecision { get; private set; } = OverwriteDecisions.UserDecide;
        /// <summary>
        /// ReplaceAll and Skip cover every duplicate at once; UserDecide leaves each duplicate to
        /// the caller.
        /// </summary>
        public enum OverwriteDecisions
        {
            ReplaceAll,
            Skip,
            UserDecide
        }

        public ReplaceOrSkipFilesDialog(int totalMoving, int totalDuplicates, string fromDirectory, string toDirectory)
        {
            InitializeComponent();
            this.DataContext = this;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Owner = System.Windows.Application.Current.MainWindow;
            TotalMoving = totalMoving;
            TotalDuplicates = totalDuplicates;
            FromDirectory = fromDirectory;
            ToDirectory = toDirectory;
        }


        /// <summary>
        /// DialogResult is never set by these handlers, so callers must read OverwriteDecision
        /// rather than the ShowDialog return value.
        /// </summary>
        private void OnReplaceAllClick(object sender, RoutedEventArgs e)
        {
            this.OverwriteDecision = OverwriteDecisions.ReplaceAll;
            Close();
        }

        private void OnSkipClick(object sender, RoutedEventArgs e)
        {
            this.OverwriteDecision = OverwriteDecisions.Skip;
            Close();
        }

        private void OnLetUserDecideClick(object sender, RoutedEventArgs e)
        {
            this.OverwriteDecision = OverwriteDecisions.UserDecide;
            Close();
        }
    }
}
