/*
 * Shows startup progress from the shared LoadingInfo.Tasks strings, listing only the last four
 * through a filtered CollectionViewSource. The constructor subscribes to changes in that
 * collection and OnClosed unsubscribes. Each change refreshes the filter and checks whether any
 * entry starts with "ERROR:", which switches the window to a failure layout with a close button.
 * Once shown, the failure layout stays, and the close button shuts the application down with exit
 * code -1.
 */
using System;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using Impression.Components;

namespace ImpressionScribe.Dialogs
{
    /// <summary>
    /// Interaction logic for SplashWindow.xaml
    /// </summary>
    public partial class SplashWindow : Window
    {
        private CollectionViewSource _lastTasksView;
        /// <summary>
        /// Once true it stays true, and UpdateFailureUi returns early.
        /// </summary>
        private bool _isFailureUiShown;

        public SplashWindow()
        {
            InitializeComponent();

            // FindResource throws if the XAML defines no resource with this key.
            _lastTasksView = (CollectionViewSource)this.FindResource("LastTasksView");
            _lastTasksView.Filter += LastTasksView_Filter;

            // The subscription is made only if the collection already exists when the window is
            // built.
            if (LoadingInfo.Tasks != null)
            {
                LoadingInfo.Tasks.CollectionChanged += Tasks_CollectionChanged;
            }

            // If startup already wrote an error (fast path), show the close button immediately.
            UpdateFailureUi();
        }

        /// <summary>
        /// Public so startup code can switch to the failure layout directly; the refresh reapplies
        /// the filter to the list.
        /// </summary>
        public void ShowFailureUi()
        {
            _isFailureUiShown = true;
            this.LoadingProgress.Visibility = Visibility.Collapsed;
            this.LoadingCaption.Visibility = Visibility.Collapsed;
            this.StartupProjectText.Text = "Scribe could not finish starting.";
            this.TaskList.MinHeight = 48;
            this.FailureTextBlock.Visibility = Visibility.Visible;
            this.CloseButton.Visibility = Visibility.Visible;
            _lastTasksView?.View?.Refresh();
        }

        public void ShowProjectLoading(string projectTitle)
        {
            // A null, empty or whitespace title gives the generic message.
            this.StartupProjectText.Text = string.IsNullOrWhiteSpace(projectTitle)
                ? "Opening your last project..."
                : $"Opening {projectTitle}...";
        }

        private void Tasks_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (_lastTasksView?.View != null)
            {
                // The filter depends on each entry's position, so a new entry can push an older
                // one out of the last four; the refresh reapplies it.
                _lastTasksView.View.Refresh();
            }

            UpdateFailureUi();
        }

        private void UpdateFailureUi()
        {
            if (_isFailureUiShown)
            {
                return;
            }

            var tasks = LoadingInfo.Tasks;
            if (tasks == null || tasks.Count == 0)
            {
                return;
            }

            // Case-insensitive prefix test, so "error: no database" also triggers the failure
            // layout.
            if (tasks.Any(t => !string.IsNullOrWhiteSpace(t) && t.StartsWith("ERROR:", StringComparison.OrdinalIgnoreCase)))
            {
                ShowFailureUi();
            }
        }

        private void LastTasksView_Filter(object sender, FilterEventArgs e)
        {
            var item = e.Item as string;
            if (item == null)
            {
                e.Accepted = false;
                return;
            }

            var tasks = LoadingInfo.Tasks;
            if (tasks == null || tasks.Count == 0)
            {
                e.Accepted = false;
                return;
            }

            // Show only the last N entries (most recent status at bottom).
            const int visibleCount = 4;
            // IndexOf returns the first match, so repeated identical strings all take the index of
            // the earliest copy.
            var idx = tasks.IndexOf(item);
            if (idx < 0)
            {
                e.Accepted = false;
                return;
            }

            // With 10 tasks, 10 - 4 = 6, so indices 6 to 9 show; with 3 tasks the bound is -1 and
            // all of them show.
            e.Accepted = idx >= (tasks.Count - visibleCount);
        }

        private void CloseButton_Click(object sender, RoutedEventArgs e)
        {
            // Ends the whole application, not just this window.
            Application.Current.Shutdown(-1);
        }

        protected override void OnClosed(EventArgs e)
        {
            if (LoadingInfo.Tasks != null)
            {
                // Unsubscribing stops later changes to LoadingInfo.Tasks from calling into this
                // closed window.
                LoadingInfo.Tasks.CollectionChanged -= Tasks_CollectionChanged;
            }

            if (_lastTasksView != null)
            {
                _lastTasksView.Filter -= LastTasksView_Filter;
            }

            base.OnClosed(e);
        }
    }
}
