/*
 * Runs a checkout page in a WebView2 control. On load it asks the payment API to start a payment,
 * navigates to the returned URL, and watches navigations for the caller's success and cancel URL
 * prefixes. Reaching the success prefix starts polling the order status; once the status confirms
 * payment, the action button becomes "Continue" and closes the window with DialogResult true. The
 * cancel prefix, errors and a polling timeout close the window with false. PaymentSucceeded and
 * FinalOrderStatus report the outcome to the caller, and the window disposes the API client it was
 * given when it closes.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using Microsoft.Web.WebView2.Core;

namespace ImpressionScribe.Licensing
{
    public partial class PaymentWindow : Window
    {
        private readonly PaymentApiClient _apiClient;
        private readonly StartPaymentRequest _request;
        /// <summary>
        /// An empty prefix, including one passed as null, turns off matching for that outcome.
        /// </summary>
        private readonly string _successUrlPrefix;
        private readonly string _cancelUrlPrefix;
        /// <summary>
        /// Set only in OnClosed; the polling loop checks it so it stops querying once the window is
        /// gone.
        /// </summary>
        private bool _isClosing;
        /// <summary>
        /// Set when verification starts and never cleared, so verification runs at most once per
        /// window.
        /// </summary>
        private bool _isVerifyingPayment;

        public bool PaymentSucceeded { get; private set; }
        /// <summary>
        /// Holds the server's status string, or "cancelled", "error" or "unknown".
        /// </summary>
        public string FinalOrderStatus { get; private set; }
        public string OrderId => _request.OrderId;

        public PaymentWindow(PaymentApiClient apiClient, StartPaymentRequest request, string successUrlPrefix, string cancelUrlPrefix)
        {
            _apiClient = apiClient ?? throw new ArgumentNullException(nameof(apiClient));
            _request = request ?? throw new ArgumentNullException(nameof(request));
            _successUrlPrefix = successUrlPrefix ?? string.Empty;
            _cancelUrlPrefix = cancelUrlPrefix ?? string.Empty;

            InitializeComponent();
            // The asynchronous browser and payment setup is deferred to Loaded, which keeps the
            // constructor synchronous.
            Loaded += OnLoaded;
        }

        private async void OnLoaded(object sender, RoutedEventArgs e)
        {
            try
            {
                StatusText.Text = "Initializing secure browser...";

                var environment = await CreateWebView2EnvironmentAsync();
                await Browser.EnsureCoreWebView2Async(environment);

                // The handlers are attached before any navigation so that even the first redirect
                // to a success or cancel URL is seen.
                Browser.CoreWebView2.NavigationStarting += CoreWebView2_NavigationStarting;
                Browser.CoreWebView2.NavigationCompleted += CoreWebView2_NavigationCompleted;

                StatusText.Text = "Contacting payment server...";
                var start = await _apiClient.StartPaymentAsync(_request);

                // Each of the three rejection cases shows a message and closes the window; because
                // PaymentSucceeded is still false, OnClosing will also ask for confirmation.
                if (start == null)
                {
                    MessageBox.Show(this, "The payment server returned no response.", "Payment Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    Close();
                    return;
                }

                if (!string.IsNullOrWhiteSpace(start.Error))
                {
                    MessageBox.Show(this, start.Error, "Payment Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    Close();
                    return;
                }

                if (string.IsNullOrWhiteSpace(start.Url))
                {
                    MessageBox.Show(this, "The payment URL was missing.", "Payment Error", MessageBoxButton.OK, MessageBoxImage.Error);
                    Close();
                    return;
                }

                StatusText.Text = "Loading secure checkout...";
                // A malformed URL makes the Uri constructor throw, and the catch below handles it
                // like any other setup error.
                Browser.Source = new Uri(start.Url);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Payment Error", MessageBoxButton.OK, MessageBoxImage.Error);
                Close();
            }
        }

        private static Task<CoreWebView2Environment> CreateWebView2EnvironmentAsync()
        {
            // A per-user profile folder under local application data, created first because the
            // WebView2 environment stores its browser data there.
            var userDataFolder = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Sybemex",
                "Impression",
                "Scribe",
                "PaymentWebView2");

            Directory.CreateDirectory(userDataFolder);

            return CoreWebView2Environment.CreateAsync(
                browserExecutableFolder: null,
                userDataFolder: userDataFolder,
                options: null);
        }

        /// <summary>
        /// Only updates the status text and never cancels a navigation; the actual decisions happen
        /// in NavigationCompleted.
        /// </summary>
        private void CoreWebView2_NavigationStarting(object sender, CoreWebView2NavigationStartingEventArgs e)
        {
            var uri = e.Uri ?? string.Empty;

            // Success is checked before cancel, so a URL that matches both prefixes is treated as
            // success.
            if (!string.IsNullOrWhiteSpace(_successUrlPrefix) &&
                uri.StartsWith(_successUrlPrefix, StringComparison.OrdinalIgnoreCase))
            {
                StatusText.Text = "Finalizing payment...";
                return;
            }

            if (!string.IsNullOrWhiteSpace(_cancelUrlPrefix) &&
                uri.StartsWith(_cancelUrlPrefix, StringComparison.OrdinalIgnoreCase))
            {
                StatusText.Text = "Payment cancelled.";
            }
        }

        private async void CoreWebView2_NavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs e)
        {
            // Reads the control's current Source rather than the event arguments, so the match is
            // made against the page that was actually reached.
            var uri = Browser.Source != null ? Browser.Source.ToString() : string.Empty;

            if (!string.IsNullOrWhiteSpace(_successUrlPrefix) &&
                uri.StartsWith(_successUrlPrefix, StringComparison.OrdinalIgnoreCase))
            {
                await HandleSuccessNavigationAsync();
                return;
            }

            if (!string.IsNullOrWhiteSpace(_cancelUrlPrefix) &&
                uri.StartsWith(_cancelUrlPrefix, StringComparison.OrdinalIgnoreCase))
            {
                PaymentSucceeded = false;
                FinalOrderStatus = "cancelled";
                // Setting DialogResult requires that the window was opened with ShowDialog.
                DialogResult = false;
                Close();
            }
        }

        private async Task HandleSuccessNavigationAsync()
        {
            if (_isVerifyingPayment || PaymentSucceeded)
                return;

            _isVerifyingPayment = true;
            StatusText.Text = "Verifying payment...";

            try
            {
                // The first status query only happens after this initial wait.
                await Task.Delay(2500);

                OrderStatusResponse status = null;

                // Up to 30 queries one second apart; a delay follows even the last failed attempt,
                // so the worst case is about 2.5 + 30 seconds of waiting plus request time.
                for (var attempt = 0; attempt < 30; attempt++)
                {
                    if (_isClosing)
                        return;

                    status = await _apiClient.GetOrderStatusAsync(_request.OrderId);

                    var currentStatus = status != null ? status.Status : "(null)";
                    Console.WriteLine($"Attempt {attempt + 1}/30: {currentStatus}");

                    // Either status value, compared case-insensitively, counts as paid.
                    if (status != null &&
                        (string.Equals(status.Status, "checkout_completed", StringComparison.OrdinalIgnoreCase) ||
                         string.Equals(status.Status, "active", StringComparison.OrdinalIgnoreCase)))
                    {
                        PaymentSucceeded = true;
                        FinalOrderStatus = status.Status;
                        StatusText.Text = "Payment confirmed. Review the details above, then continue.";
                        PaymentActionButton.Content = "Continue";
                        // The window stays open after confirmation; the user closes it with the
                        // relabelled button.
                        return;
                    }

                    await Task.Delay(1000);
                }

                PaymentSucceeded = false;
                // Keeps the last status the server reported, or "unknown" if every query returned
                // null.
                FinalOrderStatus = status != null ? status.Status : "unknown";

                MessageBox.Show(
                    this,
                    "The payment page completed, but the application could not confirm payment yet.\n\n" +
                    "If your purchase succeeded in Stripe, your license email may still arrive shortly. You can also reopen the app and activate once you receive the key.",
                    "Payment Still Processing",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);

                DialogResult = false;
                Close();
            }
            catch (Exception ex)
            {
                // Any exception thrown during polling ends verification with the status "error".
                PaymentSucceeded = false;
                FinalOrderStatus = "error";

                MessageBox.Show(
                    this,
                    "Payment verification failed: " + ex.Message,
                    "Payment Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);

                DialogResult = false;
                Close();
            }
        }

        /// <summary>
        /// The same button cancels before payment is confirmed and confirms afterwards.
        /// </summary>
        private void OnPaymentActionClick(object sender, RoutedEventArgs e)
        {
            if (PaymentSucceeded)
            {
                DialogResult = true;
                Close();
                return;
            }

            PaymentSucceeded = false;
            FinalOrderStatus = "cancelled";
            DialogResult = false;
            Close();
        }

        protected override void OnClosed(EventArgs e)
        {
            // Marking the window as closing here lets an in-flight polling loop exit. The window
            // owns the client from now on, and the caller must not use it after disposal;
            // exceptions from Dispose are ignored.
            _isClosing = true;

            try
            {
                _apiClient?.Dispose();
            }
            catch
            {
            }

            base.OnClosed(e);
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            // This applies to every close attempt while payment is unconfirmed, including the
            // Close calls made by this class, and answering No keeps the window open.
            if (!_isClosing && !PaymentSucceeded)
            {
                var result = MessageBox.Show(
                    this,
                    "Closing this window will stop payment verification in the app.\n\n" +
                    "If Stripe already completed the purchase, you may need to reopen the app and activate using your emailed license key.\n\n" +
                    "Close anyway?",
                    "Close Payment Window?",
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Warning);

                if (result != MessageBoxResult.Yes)
                {
                    e.Cancel = true;
                    return;
                }
            }

            base.OnClosing(e);
        }
    }
}
