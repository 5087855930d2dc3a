namespace ImpressionScribe.Dialogs
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.IO;
    using System.Linq;
    using System.Windows;

    /// <summary>
    /// Interaction logic for FileCopier.xaml
    /// </summary>
    public partial class FileCopier : Window
    {
        /*
         * This is the class that does the work of copying files, updating
         * the progress bar, and providing feedback to the user.
         *
         * Inside here you will see something called a 'BackgroundWorker'.
         * A BackgroundWorker was developed by Microsoft using 'Threads', and
         * is really the old way of interacting with components to access them
         * from different threads.  The problem with this is that if we update
         * something on our graphical interface (UI) from a different thread,
         * we get thread exceptions.
         *
         * As such, this class uses the Microsoft's BackgroundWorker mechanism
         * to perform the copying of files, and some extract code to invoke
         * UI code to send the interface (UI) update notifications back onto
         * the user interface thread to avoid these issues.
         */
        private int _overwriteCount;

        #region Helper

        // Helpers to reduce the repetitive pattern of calling Application.Current.Dispatcher.Invoke(...) throughout this class.
        private static T OnUI<T>(Func<T> func)
        {
            // Invoke blocks the worker thread until the UI delegate returns, so message box
            // answers are available right after the call.
            return Application.Current.Dispatcher.Invoke(func);
        }

        private static void OnUI(Action action)
        {
            Application.Current.Dispatcher.Invoke(action);
        }
        #endregion
        #region Fields

        private Dictionary<string, string> _transfers = new Dictionary<string, string>();
        private BackgroundWorker _backgroundWorker;
        private bool _silentClose = false;
        private ReplaceOrSkipFilesDialog.OverwriteDecisions _overWriteType = ReplaceOrSkipFilesDialog.OverwriteDecisions.UserDecide;

        // Counters tracked for the completion summary shown to the user.
        private int _copied = 0;
        private int _overwritten = 0;
        private int _skipped = 0;
        private int _errors = 0;

        // Wall-clock timer started when the copy job actually begins (in OnWindowLoaded)
        // and stopped when the copier finishes.
        private readonly Stopwatch _copyTimer = new Stopwatch();
        #endregion
        #region So, it begins...

        /// <summary>
        /// Keys are source paths and values are destination paths. An empty dictionary would throw
        /// at First() only if more than one destination existed, which cannot happen, so an empty
        /// batch skips the dialog.
        /// </summary>
        public FileCopier (Dictionary<string, string> files)
        {
            this.InitializeComponent();
            this.DataContext = this;

            this.WindowStartupLocation = WindowStartupLocation.CenterOwner;
            this.Owner = Application.Current.MainWindow;
            this._transfers = files;

            // Iterate to see how many destination files exist
            foreach (var _transfer in this._transfers)
            {
                if (System.IO.File.Exists(_transfer.Value))
                {
                    // Counted before the copy starts; this count decides between a per-file prompt
                    // and the batch replace-or-skip choice.
                    this._overwriteCount++;
                }
            }

            // The batch dialog appears only for two or more conflicts. With one conflict, the
            // worker asks about that file directly.
            if (this._overwriteCount > 1)
            {
                ReplaceOrSkipFilesDialog replaceOrSkipFilesDialog = new ReplaceOrSkipFilesDialog(
                    this._transfers.Count,
                    this._overwriteCount,
                    Path.GetFileName(Path.GetDirectoryName(this._transfers.First().Key)),
                    Path.GetFileName(Path.GetDirectoryName(this._transfers.First().Value)));

                replaceOrSkipFilesDialog.ShowDialog();
                this._overWriteType = replaceOrSkipFilesDialog.OverwriteDecision;
            }
        }

        #endregion

        #region Events

        private void OnWindowLoaded (object sender, RoutedEventArgs e)
        {
            // Start the wall-clock timer when the copy job actually begins.
            this._copyTimer.Restart();

            // Start the copy thread
            using (var backgroundWorker = this._backgroundWorker = new BackgroundWorker())
            {
                this._backgroundWorker.WorkerSupportsCancellation = true;
                this._backgroundWorker.WorkerReportsProgress = true;

                this._backgroundWorker.DoWork += this.OnCopierDoWork;
                this._backgroundWorker.RunWorkerCompleted += this.OnCopierWorkerCompleted;
                this._backgroundWorker.RunWorkerAsync();
            }
        }

        private void OnWindowClosing (object sender, CancelEventArgs e)
        {
            // Set by the completion handler so closing after the work ends skips the confirmation
            // prompt.
            if (this._silentClose)
            {
                this._silentClose = false;
                this._backgroundWorker?.CancelAsync();
                return;
            }

            if (MessageBox.Show("Closing will cancel the remaining operations, but the current operation will complete.  Would you like to proceed?", "Cancel Copy", MessageBoxButton.YesNo) == MessageBoxResult.No)
            {
                e.Cancel = true;
                return;
            }

            // Cancellation is only checked at the start of each file, so the file being copied
            // finishes first.
            this._backgroundWorker?.CancelAsync();
        }

        private void OnCopierDoWork(object sender, DoWorkEventArgs e)
        {
            // One-based position shown as "Copying i of count". Every path that skips a file must
            // advance it itself because continue bypasses the increment at the end of the loop.
            int i = 1;
            foreach (var _transfer in this._transfers)
            {
                try
                {
                    if (this._backgroundWorker.CancellationPending)
                    {
                        e.Cancel = true;
                        break;
                    }

                    var source = new FileInfo(_transfer.Key);
                    var destination = new FileInfo(_transfer.Value);
                    var count = this._transfers.Count;

                    // Validate the destination folder exists before we load it up with files
                    if (destination.Directory == null || !destination.Directory.Exists)
                    {
                        OnUI(() => MessageBox.Show(Application.Current.MainWindow, "Destination folder not found.\n\nPlease make sure the Media Repository Folder is set correctly in Project Settings and that it exists.", "Copy Files", MessageBoxButton.OK, MessageBoxImage.Warning));
                        e.Cancel = true;
                        break;
                    }

                    // Make sure the source file exists
                    if (!source.Exists)
                    {
                        OnUI(() => MessageBox.Show(Application.Current.MainWindow, "Source file not found and will be skipped:\n\n" + source.FullName, "Copy Files", MessageBoxButton.OK, MessageBoxImage.Warning));
                        this._skipped++;
                        i++;
                        continue;
                    }

                    // Destination exists and there is a single conflict, so ask the user
                    if (destination.Exists && this._overwriteCount <= 1)
                    {
                        var copyFilesResult = OnUI(() => MessageBox.Show(Application.Current.MainWindow, "A file with the following name already exists:\n\n" + destination.Name + "\n\nWould you like to overwrite it?", "Copy File", MessageBoxButton.YesNoCancel, MessageBoxImage.Question));

                        // Yes, overwrite
                        if (copyFilesResult == MessageBoxResult.Yes)
                        {
                            // The existing file is deleted before copying, so if the copy then
                            // fails the old file is already gone.
                            destination.Delete();
                            this._overwritten++;
                        }
                        // No, skip
                        else if (copyFilesResult == MessageBoxResult.No)
                        {
                            this._skipped++;
                            i++;
                            continue;
                        }
                        // Cancel
                        else if (copyFilesResult == MessageBoxResult.Cancel)
                        {
                            e.Cancel = true;
                            break;
                        }
                    }
                    else if (destination.Exists && this._overwriteCount > 1)
                    {
                        // Depending on the users choice
                        switch (this._overWriteType)
                        {
                            case ReplaceOrSkipFilesDialog.OverwriteDecisions.ReplaceAll:
                                destination.Delete();
                                this._overwritten++;
                                break;
                            case ReplaceOrSkipFilesDialog.OverwriteDecisions.Skip:
                                this._skipped++;
                                i++;
                                continue;
                            // An unknown or unset decision falls through to asking about each
                            // file.
                            default:
                            case ReplaceOrSkipFilesDialog.OverwriteDecisions.UserDecide:
                                {
                                    var copyFilesResult = OnUI(() => MessageBox.Show(Application.Current.MainWindow, "A file with the following name already exists:\n\n" + destination.Name + "\n\nWould you like to overwrite it?", "Copy File", MessageBoxButton.YesNoCancel, MessageBoxImage.Question));

                                    // Yes, overwrite
                                    if (copyFilesResult == MessageBoxResult.Yes)
                                    {
                                        destination.Delete();
                                        this._overwritten++;
                                    }
                                    // No, skip
                                    else if (copyFilesResult == MessageBoxResult.No)
                                    {
                                        this._skipped++;
                                        i++;
                                        continue;
                                    }
                                    // Cancel
                                    else if (copyFilesResult == MessageBoxResult.Cancel)
                                    {
                                        e.Cancel = true;
                                        // Returns rather than breaks, which skips the final
                                        // cancellation check. e.Cancel is already set.
                                        return;
                                    }
                                }

                                break;
                        }
                    }

                    // Copy the file
                    FileCopy.Copyfile(
                        source,
                        destination,
                        (x) =>
                        {
                            // BeginInvoke does not wait, so progress updates never block the copy.
                            // Updates can still be queued after the file has finished.
                            this._progressBar.Dispatcher.BeginInvoke(
                                new Action(
                                    delegate ()
                                    {
                                        this._progressBar.Value = x;
                                        this._txtSourceFolder.Text = source.Directory.Name;
                                        this._txtDestinationFolder.Text = destination.Directory.Name;
                                        this._txtCurrentFile.Text = destination.Name;
                                        this._txtStatus.Text = $"Copying {i} of {count}";
                                        this._txtPercent.Text = x.ToString() + "%";
                                    }
                                )
                            );
                        }
                    );

                    // Counted even for overwrites, so Copied includes every file counted in
                    // Overwrote.
                    this._copied++;
                }
                catch (Exception ex)
                {
                    // Errors are counted per file. OK continues with the next file, and Cancel
                    // stops the batch.
                    this._errors++;
                    var copyFilesResult = OnUI(() => MessageBox.Show(Application.Current.MainWindow, "Could not copy file : " + Path.GetFileName(_transfer.Key) + "\n\nError: " + ex.GetBaseException().Message, "Copy Error", MessageBoxButton.OKCancel, MessageBoxImage.Error));
                    if (copyFilesResult == MessageBoxResult.Cancel)
                    {
                        e.Cancel = true;
                        break;
                    }
                }

                i++;
            }

            // Catches a close request made during the last file, so the summary reports it as
            // cancelled.
            if (this._backgroundWorker != null && this._backgroundWorker.CancellationPending)
            {
                e.Cancel = true;
            }
        }

        private void OnCopierWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            // Stop the timer before tearing the window down so elapsed time reflects
            // just the copy work.
            this._copyTimer.Stop();
            TimeSpan elapsed = this._copyTimer.Elapsed;

            // Get rid of the window
            this._silentClose = true;
            this.Close();

            // Summary of the outcome for the user, shown over the owner window.
            int processed = this._transfers.Count;
            string header = e.Cancelled
                ? "Copy Cancelled"
                : (this._errors > 0 ? "Copy Completed (with errors)" : "Copy Completed");
            string body =
                $"Processed: {processed} file(s)\n" +
                $"Copied:    {this._copied}\n" +
                $"Overwrote: {this._overwritten}\n" +
                $"Skipped:   {this._skipped}\n" +
                $"Errors:    {this._errors}\n" +
                $"Time:      {elapsed.TotalSeconds:F1}s";
            // Owner is the main window set in the constructor, so the summary shows after this
            // window has closed.
            OnUI(() => MessageBox.Show(this.Owner ?? Application.Current.MainWindow, body, header, MessageBoxButton.OK, this._errors > 0 ? MessageBoxImage.Warning : MessageBoxImage.Information));
        }

        #endregion
    }
}
