/*
 * Starts the WPF application in a fixed sequence. It installs handlers for dispatcher, AppDomain
 * and unobserved task exceptions, awaits a license check, sets the database connect timeout,
 * binding trace level and default animation frame rate, then shows a splash window and the main
 * window. The local Step helper records each stage in startup_steps.log, so the catch block can
 * name the last stage reached in the log and on the splash. Dispatcher exceptions fall into three
 * groups: late layout errors during a requested shutdown, specific recoverable AvalonDock drop and
 * read-only binding failures, and fatal errors. The first two are logged and marked handled; fatal
 * ones show a single error dialog and request shutdown. RequestShutdown sets a flag that the
 * late-layout check reads, then posts Shutdown to the dispatcher.
 */
using Fluent;
using Impression.Components;
using Impression.DB;
using Impression.Persistence;
using ImpressionScribe.Licensing;
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace ImpressionScribe
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        #region Properties

        // Global variables
        protected ContentDatabase db;
        protected Lesson lesson;
        protected bool changesPending;
        /// <summary>
        /// Set during startup and cleared by CloseSplash, so SplashWindowInstance is null before
        /// the splash is created and after it is closed.
        /// </summary>
        private Dialogs.SplashWindow _splash;
        /// <summary>
        /// Set by RequestShutdown and never cleared here; IsLateLayoutShutdownException matches
        /// nothing until it is true.
        /// </summary>
        private bool _shutdownRequested;
        internal Dialogs.SplashWindow SplashWindowInstance => _splash;
        #endregion

        /// <summary>
        /// Because this is async void, the code after the await continues on the dispatcher, and
        /// the surrounding try still catches failures from every later step.
        /// </summary>
        protected override async void OnStartup(StartupEventArgs e)
        {
            // Holds the label of the last stage reached; the catch block reads it to report where
            // startup failed.
            string step = "0 (enter)";
            // Updates step before writing, so the label is current even if the file append fails;
            // any IO failure is swallowed so diagnostics can never abort startup.
            void Step(string s) { step = s; try { var d = Logger.GetLogFolder(); System.IO.Directory.CreateDirectory(d); System.IO.File.AppendAllText(System.IO.Path.Combine(d, "startup_steps.log"), System.DateTime.Now.ToString("o") + "  " + step + Environment.NewLine); } catch { } }

            try
            {
                Step("1 hook DispatcherUnhandledException");
                // The three branches are checked in order, and every one marks the exception
                // handled; only the fatal branch also requests shutdown with exit code -1.
                DispatcherUnhandledException += (s, ex) =>
                {
                    if (IsLateLayoutShutdownException(ex.Exception))
                    {
                        DatabaseFailure.Report("finish a late layout binding during shutdown", ex.Exception, false);
                        ex.Handled = true;
                        return;
                    }

                    if (IsRecoverableUiException(ex.Exception))
                    {
                        HandleRecoverableUiException("DispatcherUnhandledException", ex.Exception);
                        ex.Handled = true;
                        return;
                    }

                    HandleFatalUiException("DispatcherUnhandledException", ex.Exception);
                    ex.Handled = true;
                    RequestShutdown(-1);
                };

                Step("2 hook AppDomain.UnhandledException");
                // This event cannot mark the exception handled, so the handler logs it, shows the
                // dialog directly and ends the process with -1 without going through the
                // dispatcher.
                AppDomain.CurrentDomain.UnhandledException += (s, ex) =>
                {
                    HandleFatalNonUiException("AppDomain.UnhandledException", ex.ExceptionObject as Exception);
                    Environment.Exit(-1);
                };

                Step("3 hook TaskScheduler.UnobservedTaskException");
                TaskScheduler.UnobservedTaskException += (s, ex) =>
                {
                    try { Logger.LogException("TaskScheduler.UnobservedTaskException", ex.Exception); } catch { }
                    // Marking the exception observed keeps the runtime's unobserved-exception
                    // escalation policy from applying to it.
                    ex.SetObserved();
                };

                // Verify authorization before any MainWindow is created or shown.
                Step("4 LicenseGuard.EnforceAsync");
                // Set before the await, so no window opened and closed during the license check
                // can end the application under the default last-window rule.
                ShutdownMode = ShutdownMode.OnExplicitShutdown;
                if (!await LicenseGuard.EnforceAsync(null))
                {
                    // Denied: do not create MainWindow here.
                    return;
                }
                // If the dispatcher shut down while we were awaiting, abandon startup.
                if (Dispatcher?.HasShutdownStarted == true)
                {
                    return;
                }

                Step("5 base.OnStartup");
                // Connect timeout used while the main window opens its local database.
                SQLConnectorDatabase.DefaultConnectTimeoutSeconds = 5;
                // Raises the Startup event for any subscribers.
                base.OnStartup(e);

                Step("6 PresentationTraceSources");
                // Keep binding warnings in the trace output.
                System.Diagnostics.PresentationTraceSources.DataBindingSource.Switch.Level =
                    System.Diagnostics.SourceLevels.Warning;
                // Changes the default DesiredFrameRate of every Timeline that does not set its own
                // value to 5. It has to run before any Timeline clock is created.
                Step("7 OverrideMetadata DesiredFrameRate");
                // Reduce animation frame rate (default 60 fps)
                Timeline.DesiredFrameRateProperty.OverrideMetadata(
                    typeof(Timeline),
                    new FrameworkPropertyMetadata { DefaultValue = 5 });

                Step("8 create splash");
                // Create splash after override to avoid early Timeline.CreateClock invocation
                _splash = new ImpressionScribe.Dialogs.SplashWindow
                {
                    Topmost = false,
                    ShowInTaskbar = false,
                    WindowStartupLocation = WindowStartupLocation.CenterScreen
                };

                Step("9 LoadingInfo.Initialize");
                // Initialized with the UI dispatcher before the splash is shown;
                // AppendSplashStatus later adds lines to LoadingInfo.Tasks.
                LoadingInfo.Initialize(Dispatcher);

                Step("10 splash.Show");
                _splash.Show();
                Step("11 new MainWindow");
                var main = new MainWindow();
                Step("12 assign MainWindow & show");
                this.MainWindow = main;
                // Closing the main window is the explicit trigger for app exit.
                this.ShutdownMode = ShutdownMode.OnExplicitShutdown;
                // Closing the main window exits with code 0 through RequestShutdown, so Shutdown
                // is posted to the dispatcher instead of running inside the Closed event.
                main.Closed += (sender, args) => RequestShutdown(0);
                main.Show();
                Step("13 done");
            }
            catch (Exception ex)
            {
                // Last-resort guard: log the failing step and exception so a
                // silent exit leaves a trail in the diagnostics.
                try { Logger.LogException("Startup failed at step: " + step, ex); } catch { }
                // The splash stays open until the error dialog is dismissed so these status lines are visible.
                AppendSplashStatus("ERROR: Startup failed at " + step);
                // Adds the innermost exception's message as a second status line.
                AppendSplashStatus(GetStartupErrorSummary(ex));
                TryShowFatalMessageBox(ex);
                RequestShutdown(-1);
            }
        }

        /// <summary>
        /// Set to 1 by the first fatal dialog request; it is an int so Interlocked.Exchange can
        /// test and set it atomically across threads.
        /// </summary>
        private static int _fatalDialogShown;

        /// <summary>
        /// Logs the exception, then shows at most one fatal dialog for the lifetime of the process.
        /// </summary>
        private static void HandleFatalUiException(string source, Exception ex)
        {
            Logger.LogException(source, ex);
            ShowFatalMessageOnce(ex);
        }

        /// <summary>
        /// Writes a detailed entry and a one-line summary, each in its own try so a failure in one
        /// does not skip the other; a null exception appears as "(unknown)".
        /// </summary>
        private static void HandleRecoverableUiException(string source, Exception ex)
        {
            try { Logger.LogRecoverableException(source, ex); } catch { }
            try
            {
                Logger.LogText("Recovered UI exception: " + (ex?.GetType().FullName ?? "(unknown)") + " - " + ex?.Message);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Used from the AppDomain handler, which may run on any thread; it shows the dialog
        /// directly, without the once-guard, just before the process exits.
        /// </summary>
        private static void HandleFatalNonUiException(string source, Exception ex)
        {
            Logger.LogException(source, ex);
            TryShowFatalMessageBox(ex);
        }

        /// <summary>
        /// Show the fatal error to the user at most once, from the UI thread.
        /// Prevents a flood of identical MessageBoxes when the thrown exception
        /// is raised repeatedly.
        /// </summary>
        private static void ShowFatalMessageOnce(Exception ex)
        {
            // Exchange returns the previous value, so only the first caller sees 0 and continues;
            // every later or concurrent caller sees 1 and returns.
            if (Interlocked.Exchange(ref _fatalDialogShown, 1) != 0)
            {
                return;
            }

            // Send priority queues the dialog ahead of other pending dispatcher work. If
            // Application.Current or its dispatcher throws, the dialog is shown on the current
            // thread.
            try
            {
                // Marshal onto the UI thread if we can, otherwise fall back to direct call.
                Application.Current.Dispatcher.BeginInvoke(new Action(() => TryShowFatalMessageBox(ex)), DispatcherPriority.Send);
            }
            catch
            {
                TryShowFatalMessageBox(ex);
            }
        }

        /// <summary>
        /// Any exception from reading the log folder or showing the box is swallowed.
        /// </summary>
        private static void TryShowFatalMessageBox(Exception ex)
        {
            try
            {
                var folder = Logger.GetLogFolder();
                string message = "Impression Scribe encountered an unexpected error and must close.\r\n\r\n"
                    + "A diagnostic log was saved to:\r\n"
                    + folder
                    + "\r\n\r\n"
                    + "Please send the newest crash_*.log file to support.";
                MessageBox.Show(message, "Impression Scribe", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            catch
            {
                // If the message box fails, there is nothing left to do.
            }
        }

        /// <summary>
        /// Adds one status line to LoadingInfo.Tasks. Blank messages, a dispatcher that is shutting
        /// down, and a null Tasks list are silently ignored.
        /// </summary>
        private void AppendSplashStatus(string message)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(message))
                {
                    return;
                }

                if (Dispatcher == null || Dispatcher.HasShutdownStarted)
                {
                    return;
                }

                // From another thread the method re-enters itself synchronously on the UI thread,
                // so the list is only changed by the dispatcher thread.
                if (!Dispatcher.CheckAccess())
                {
                    Dispatcher.Invoke(new Action(() => AppendSplashStatus(message)));
                    return;
                }

                if (Impression.Components.LoadingInfo.Tasks == null)
                {
                    return;
                }

                Impression.Components.LoadingInfo.Tasks.Add(message);
            }
            catch
            {
                // Startup diagnostics should never throw from inside the OnStartup catch.
            }
        }

        /// <summary>
        /// Example: an outer exception whose inner exception says "File in use" gives "ERROR: File
        /// in use". If the innermost message is blank, the outer message is used; if both are
        /// blank, a fixed unknown-error text is returned.
        /// </summary>
        private static string GetStartupErrorSummary(Exception ex)
        {
            if (ex == null)
            {
                return "ERROR: Unknown startup error.";
            }

            var root = ex;
            while (root.InnerException != null)
            {
                root = root.InnerException;
            }

            var rootMessage = root.Message;
            if (string.IsNullOrWhiteSpace(rootMessage))
            {
                rootMessage = ex.Message;
            }

            if (string.IsNullOrWhiteSpace(rootMessage))
            {
                return "ERROR: Unknown startup error.";
            }

            return "ERROR: " + rootMessage.Trim();
        }

        // AvalonDock can throw a NullReferenceException while resolving a drop target;
        // only that case, with a Drop frame in the stack, is treated as recoverable.
        private bool IsAvalonDockDropNullRef(Exception ex)
        {
            if (ex == null)
            {
                return false;
            }

            if (!(ex is NullReferenceException))
            {
                return false;
            }

            // ToString includes the type, message, inner exceptions and stack trace, so the checks
            // below search for frame names as plain text.
            var stackText = ex.ToString();

            // Only swallow drop-target failures; do not treat them as a general UI-thread exemption.
            if (stackText.IndexOf("Xceed.Wpf.AvalonDock", StringComparison.OrdinalIgnoreCase) < 0)
            {
                return false;
            }

            // All three substrings must be present; a NullReferenceException from AvalonDock
            // outside drop-target code is still fatal.
            if (stackText.IndexOf("DropTarget", StringComparison.OrdinalIgnoreCase) < 0)
            {
                return false;
            }

            if (stackText.IndexOf(".Drop", StringComparison.OrdinalIgnoreCase) < 0)
            {
                return false;
            }

            return true;
        }

        // Schedule the shutdown without re-entering it from the dispatcher exception handler.
        // Shutdown begins when control returns to the message loop.
        private void RequestShutdown(int exitCode)
        {
            // The flag is set even when the dispatcher is already shutting down, so late layout
            // errors are still recognised.
            _shutdownRequested = true;

            try
            {
                if (Dispatcher == null || Dispatcher.HasShutdownStarted || Dispatcher.HasShutdownFinished)
                {
                    return;
                }

                // ContextIdle runs the shutdown only after the current handler has returned to the
                // message loop. The state is checked again because a shutdown may have started in
                // the meantime.
                Dispatcher.BeginInvoke(new Action(() =>
                {
                    if (!Dispatcher.HasShutdownStarted && !Dispatcher.HasShutdownFinished)
                    {
                        Shutdown(exitCode);
                    }
                }), DispatcherPriority.ContextIdle);
            }
            catch
            {
                // Dispatcher shutdown owns final termination.
            }
        }

        /// <summary>
        /// Matches only after a shutdown request and walks the inner-exception chain. All four
        /// conditions must hold on the same exception.
        /// </summary>
        private bool IsLateLayoutShutdownException(Exception exception)
        {
            if (!_shutdownRequested)
            {
                return false;
            }

            for (var current = exception; current != null; current = current.InnerException)
            {
                // StackTrace can be null for an exception that was never thrown;
                // ContainsOrdinalIgnoreCase then returns false and the exception does not match.
                if (current is InvalidOperationException
                    && ContainsOrdinalIgnoreCase(current.Message, "Application object is being shut down")
                    && ContainsOrdinalIgnoreCase(current.StackTrace, "LayoutPanel.")
                    && ContainsOrdinalIgnoreCase(current.StackTrace, "MS.Internal.Data."))
                {
                    return true;
                }
            }

            return false;
        }

        private bool IsRecoverableUiException(Exception ex)
        {
            return IsAvalonDockDropNullRef(ex) || IsRecoverableWpfBindingException(ex);
        }

        /// <summary>
        /// Each exception in the chain is tested with its own message and its ToString text, which
        /// also includes its inner exceptions.
        /// </summary>
        private static bool IsRecoverableWpfBindingException(Exception ex)
        {
            // A two-way binding on a read-only property is recoverable; keep the existing UI.
            for (var current = ex; current != null; current = current.InnerException)
            {
                if (current is InvalidOperationException
                    && ContainsOrdinalIgnoreCase(current.Message, "TwoWay or OneWayToSource binding cannot work on the read-only property")
                    && ContainsOrdinalIgnoreCase(current.ToString(), "MS.Internal.Data"))
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns false instead of throwing when either argument is null.
        /// </summary>
        private static bool ContainsOrdinalIgnoreCase(string value, string pattern)
        {
            return value != null
                && pattern != null
                && value.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>
        /// Safe to call more than once, since the field is cleared after the first close.
        /// </summary>
        internal void CloseSplash()
        {
            if (_splash != null)
            {
                _splash.Close();
                _splash = null;
            }
        }

        protected override void OnExit(ExitEventArgs e)
        {
            // Disposes the local assistant runtime singleton before base.OnExit raises the Exit
            // event.
            ImpressionScribe.AI.Help.LocalAssistantRuntime.Instance.Dispose();

            base.OnExit(e);
        }
    }

}
