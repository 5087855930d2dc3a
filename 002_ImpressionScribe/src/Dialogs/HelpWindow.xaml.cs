/*
 * Shows help pages in a WebView2 browser, with back, forward and refresh buttons and a status line
 * that shows the current address. A URL given to Navigate is stored as pending. It is only sent to
 * the browser once the window has loaded and OnLoaded has finished setting up WebView2, and
 * OnLoaded then sends it, so calls made before or after setup both end up navigating. Browser
 * navigation and history events keep the status text and the enabled state of the buttons up to
 * date. Mailto links are handed to the shell instead of being loaded, and the id of each canceled
 * navigation is remembered so its completion is not reported as a load failure.
 */
using Impression.Persistence;
using System;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using Microsoft.Web.WebView2.Core;

namespace ImpressionScribe.Dialogs
{
    public partial class HelpWindow : Window
    {
        /// <summary>
        /// Holds the latest requested URL until the browser can take it; a newer Navigate call
        /// overwrites an older one, so only the last request survives setup.
        /// </summary>
        private string _pendingUrl;
        /// <summary>
        /// Set only after the WebView2 core exists and its handlers are attached; Navigate reads it
        /// to decide whether to defer.
        /// </summary>
        private bool _isInitialized;
        /// <summary>
        /// Navigation id of a mailto navigation canceled in OnNavigationStarting, so
        /// OnNavigationCompleted can recognise that navigation's completion and skip the
        /// load-failure message.
        /// </summary>
        private ulong? _canceledExternalNavigationId;

        public HelpWindow()
        {
            InitializeComponent();
            Loaded += OnLoaded;
            // CoreWebView2 is still null here, so both buttons start disabled.
            UpdateNavigationButtons();
        }

        /// <summary>
        /// Returns before the navigation finishes; while the window is not loaded or not set up,
        /// the URL just waits in _pendingUrl for OnLoaded.
        /// </summary>
        public async void Navigate(string url)
        {
            if (string.IsNullOrWhiteSpace(url)) return;

            _pendingUrl = url;

            if (!IsLoaded || !_isInitialized) return;

            await NavigatePendingAsync();
        }

        /// <summary>
        /// Creates the WebView2 core on first load. If any step fails, _isInitialized stays false,
        /// so later Navigate calls only store their URL and the status line reports that help is
        /// unavailable.
        /// </summary>
        private async void OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                StatusText.Text = "Initializing help...";

                CoreWebView2Environment environment = await CreateWebView2EnvironmentAsync();
                await Browser.EnsureCoreWebView2Async(environment);
                Browser.CoreWebView2.NavigationStarting += OnNavigationStarting;
                Browser.CoreWebView2.NavigationCompleted += OnNavigationCompleted;
                Browser.CoreWebView2.HistoryChanged += OnHistoryChanged;
                Browser.CoreWebView2.SourceChanged += OnSourceChanged;
                Browser.CoreWebView2.Settings.AreDefaultScriptDialogsEnabled = false;

                // From here on, Navigate sends URLs directly instead of only storing them; the
                // flush below sends whatever arrived earlier.
                _isInitialized = true;
                await NavigatePendingAsync();
            }
            catch (Exception ex)
            {
                StatusText.Text = "Help is unavailable.";
                MessageBox.Show(this, ex.Message, "Help Not Available", MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }

        private static Task<CoreWebView2Environment> CreateWebView2EnvironmentAsync()
        {
            // Browser profile data goes in a fixed folder under the local application data folder,
            // so it persists between runs; the folder is created before the environment is asked
            // to use it.
            string userDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Sybemex", "Impression", "Scribe", "HelpWebView2");
            Directory.CreateDirectory(userDataFolder);
            return CoreWebView2Environment.CreateAsync(null, userDataFolder);
        }

        /// <summary>
        /// Takes and clears the pending URL, so each request is sent once; does nothing if no URL
        /// is pending or the core does not exist yet. Returns an already completed task because it
        /// only starts the navigation.
        /// </summary>
        private Task NavigatePendingAsync()
        {
            if (string.IsNullOrWhiteSpace(_pendingUrl) || Browser.CoreWebView2 == null) return Task.CompletedTask;

            string url = _pendingUrl;
            _pendingUrl = null;
            Browser.CoreWebView2.Navigate(url);
            QueueNavigationButtonUpdate();
            return Task.CompletedTask;
        }

        private void OnNavigationStarting(object sender, CoreWebView2NavigationStartingEventArgs e)
        {
            // A mailto link is opened by the shell, and the in-browser navigation is canceled; the
            // address line is reset to the page still shown.
            if (TryOpenExternalProtocol(e.Uri))
            {
                _canceledExternalNavigationId = e.NavigationId;
                e.Cancel = true;
                UpdateAddressText();
                return;
            }

            _canceledExternalNavigationId = null;
            // Shows the target URI while it loads, or a generic message if the event carries none.
            StatusText.Text = e.Uri ?? "Loading help...";
            QueueNavigationButtonUpdate();
        }

        private void OnNavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs e)
        {
            // This is the completion of the navigation canceled for a mailto link, so the address
            // is restored and no failure is shown.
            if (_canceledExternalNavigationId == e.NavigationId)
            {
                _canceledExternalNavigationId = null;
                UpdateAddressText();
                QueueNavigationButtonUpdate();
                return;
            }

            if (e.IsSuccess)
                UpdateAddressText();
            else
                StatusText.Text = "Help page could not be loaded.";

            QueueNavigationButtonUpdate();
        }

        /// <summary>
        /// History changes can alter CanGoBack and CanGoForward as well as the address, so both are
        /// refreshed.
        /// </summary>
        private void OnHistoryChanged(object sender, object e)
        {
            UpdateAddressText();
            QueueNavigationButtonUpdate();
        }

        private void OnSourceChanged(object sender, CoreWebView2SourceChangedEventArgs e)
        {
            UpdateAddressText();
            QueueNavigationButtonUpdate();
        }

        private bool TryOpenExternalProtocol(string url)
        {
            // Only absolute mailto URIs are intercepted; anything else returns false and loads
            // normally.
            if (!Uri.TryCreate(url, UriKind.Absolute, out Uri uri) || !string.Equals(uri.Scheme, Uri.UriSchemeMailto, StringComparison.OrdinalIgnoreCase)) return false;

            try { Process.Start(new ProcessStartInfo(uri.AbsoluteUri) { UseShellExecute = true }); }
            catch (Exception ex) { MessageBox.Show(this, "The email application could not be opened.\n\n" + ex.Message, "Unable to Open Email", MessageBoxButton.OK, MessageBoxImage.Information); }
            // Returns true even when the mail program failed to start, so the navigation is still
            // canceled and only the error box is shown.
            return true;
        }

        private void UpdateAddressText()
        {
            // Prefers the core's Source and falls back to the control's Source; if both are blank,
            // the status text is left as it was.
            string url = Browser.CoreWebView2?.Source;
            if (string.IsNullOrWhiteSpace(url)) url = Browser.Source?.ToString();
            if (!string.IsNullOrWhiteSpace(url)) StatusText.Text = url;
        }

        private void OnBackClick(object sender, RoutedEventArgs e)
        {
            if (Browser.CoreWebView2 != null && Browser.CoreWebView2.CanGoBack) Browser.CoreWebView2.GoBack();
            QueueNavigationButtonUpdate();
        }

        private void OnForwardClick(object sender, RoutedEventArgs e)
        {
            if (Browser.CoreWebView2 != null && Browser.CoreWebView2.CanGoForward) Browser.CoreWebView2.GoForward();
            QueueNavigationButtonUpdate();
        }

        private void OnRefreshClick(object sender, RoutedEventArgs e)
        {
            Browser.CoreWebView2?.Reload();
            QueueNavigationButtonUpdate();
        }

        /// <summary>
        /// Reads the button state twice, at Background and then ApplicationIdle priority, so the
        /// buttons pick up CanGoBack and CanGoForward after the queued browser work has had a
        /// chance to run.
        /// </summary>
        private void QueueNavigationButtonUpdate()
        {
            Dispatcher.BeginInvoke((Action)UpdateNavigationButtons, System.Windows.Threading.DispatcherPriority.Background);
            Dispatcher.BeginInvoke((Action)UpdateNavigationButtons, System.Windows.Threading.DispatcherPriority.ApplicationIdle);
        }

        private void UpdateNavigationButtons()
        {
            BackButton.IsEnabled = Browser.CoreWebView2 != null && Browser.CoreWebView2.CanGoBack;
            ForwardButton.IsEnabled = Browser.CoreWebView2 != null && Browser.CoreWebView2.CanGoForward;
        }
    }
}
