/*
 * Runs the help window on its own background STA thread with its own WPF dispatcher, so the
 * window's message loop is separate from the caller's thread. Open stores the requested URL under
 * a lock. On first use it starts the thread; otherwise it queues delivery to the existing
 * dispatcher. Once RunDispatcher has created its dispatcher, it queues the same delivery, and
 * OpenPendingUrl takes the latest URL and creates or reuses the single window. _syncRoot guards
 * the fields shared between callers and the help thread, while _window is only touched on the help
 * thread. Dispose closes the window and stops the dispatcher, after which Open does nothing.
 */
using System;
using System.Threading;
using System.Windows.Threading;
using ImpressionScribe.Dialogs;

namespace ImpressionScribe.Dialogs
{
    public sealed class HelpWindowThreadHost : IDisposable
    {
        private readonly object _syncRoot = new object();
        private Thread _thread;
        private Dispatcher _dispatcher;
        private HelpWindow _window;
        /// <summary>
        /// Only the latest URL is kept, so several Open calls before delivery collapse into one
        /// navigation.
        /// </summary>
        private string _pendingUrl;
        private bool _isDisposed;

        public void Open(string url)
        {
            if (string.IsNullOrWhiteSpace(url)) return;

            Dispatcher dispatcher;

            lock (_syncRoot)
            {
                if (_isDisposed) return;

                _pendingUrl = url;
                // This stays null until RunDispatcher publishes the dispatcher. In that case the
                // new thread queues the open itself, and QueueOpen below returns at once.
                dispatcher = _dispatcher;

                // Checking _thread too stops a second thread from starting while the first has not
                // yet set _dispatcher.
                if (dispatcher == null && _thread == null)
                {
                    _thread = new Thread(RunDispatcher)
                    {
                        IsBackground = true,
                        Name = "Impression Scribe Help UI"
                    };

                    // WPF windows require a single-threaded apartment thread.
                    _thread.SetApartmentState(ApartmentState.STA);
                    _thread.Start();
                }
            }

            // Runs outside the lock, so queuing onto the help thread does not happen while the
            // lock is held.
            QueueOpen(dispatcher);
        }

        public void Dispose()
        {
            Dispatcher dispatcher;

            lock (_syncRoot)
            {
                if (_isDisposed) return;

                _isDisposed = true;
                _pendingUrl = null;
                dispatcher = _dispatcher;
            }

            // If the thread exists but has not yet published its dispatcher, RunDispatcher sees
            // _isDisposed and exits without starting a loop.
            if (dispatcher == null || dispatcher.HasShutdownStarted || dispatcher.HasShutdownFinished) return;

            dispatcher.BeginInvoke((Action)(() =>
            {
                if (_window != null)
                {
                    // Detached before closing because _window is cleared directly here.
                    _window.Closed -= OnWindowClosed;
                    _window.Close();
                    _window = null;
                }

                // Shutdown is queued at Background priority, so work already queued at higher
                // priority, such as the window's close processing, runs first.
                dispatcher.BeginInvokeShutdown(DispatcherPriority.Background);
            }));
        }

        private void RunDispatcher()
        {
            // Creates the dispatcher for this new thread.
            Dispatcher dispatcher = Dispatcher.CurrentDispatcher;

            lock (_syncRoot)
            {
                if (_isDisposed)
                {
                    _thread = null;
                    return;
                }

                _dispatcher = dispatcher;
            }

            // Delivers the URL that started the thread, together with any Open calls that arrived
            // before _dispatcher was set.
            QueueOpen(dispatcher);
            // Blocks here until the dispatcher is shut down.
            Dispatcher.Run();

            lock (_syncRoot)
            {
                _window = null;
                _dispatcher = null;
                _thread = null;
            }
        }

        private void QueueOpen(Dispatcher dispatcher)
        {
            // Skips a dispatcher that is missing or already stopping.
            if (dispatcher == null || dispatcher.HasShutdownStarted || dispatcher.HasShutdownFinished) return;

            dispatcher.BeginInvoke((Action)OpenPendingUrl);
        }

        private void OpenPendingUrl()
        {
            string url;

            lock (_syncRoot)
            {
                // Reads and clears the URL under the lock. If it is empty, an earlier queued call
                // has already used it, so duplicate queued calls do nothing.
                if (_isDisposed) return;
                url = _pendingUrl;
                _pendingUrl = null;
            }

            if (string.IsNullOrWhiteSpace(url)) return;

            // OnWindowClosed clears _window when the user closes the window, so the next request
            // builds a fresh one.
            if (_window == null)
            {
                _window = new HelpWindow { WindowStartupLocation = System.Windows.WindowStartupLocation.CenterScreen };
                _window.Closed += OnWindowClosed;
            }

            _window.Navigate(url);

            // Shows the window if hidden, restores it if minimised, and brings it to the front.
            if (!_window.IsVisible) _window.Show();
            if (_window.WindowState == System.Windows.WindowState.Minimized) _window.WindowState = System.Windows.WindowState.Normal;
            _window.Activate();
        }

        private void OnWindowClosed(object sender, EventArgs e)
        {
            _window = null;
        }
    }
}
