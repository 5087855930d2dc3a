/*
 * A modal wizard with five pages. It shows the Home page and loads subscription prices when it
 * opens. Activation and transfer go through the caller's LicenseManager, and on success the window
 * closes with DialogResult true and ActivationSucceeded set. Resend and purchase each create their
 * own PaymentApiClient. _monthlyOption and _yearlyOption are filled by the price load and read
 * later by the buy buttons and the savings text. Every page shares one StatusText, which is
 * cleared on each page change and receives the error messages mapped by GetErrorMessage.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Net.Http;
using System.Windows;
using System.Windows.Media.Imaging;

namespace ImpressionScribe.Licensing
{
    public partial class ActivateLicenseWindow : Window
    {
        /// <summary>
        /// Supplied by the caller and kept for the whole dialog; the activate and transfer handlers
        /// go through it, so the license state they change is the caller's.
        /// </summary>
        private readonly LicenseManager _licenseManager;

        /// <summary>
        /// Static, so the server URL is read from settings once, when the class is first used, and
        /// the same value feeds every PaymentApiClient created here.
        /// </summary>
        private static readonly string ApiBaseUrl = Properties.Settings.Default.LicenseServerUrl;

        private const string SupportEmail = "support@store.example";

        /// <summary>
        /// Null until a price load finds a matching product code, and reset to null when loading
        /// fails. StartPurchase rejects null, so the buy buttons do nothing harmful before prices
        /// arrive.
        /// </summary>
        private PurchaseOption _monthlyOption;
        private PurchaseOption _yearlyOption;

        /// <summary>
        /// Set to true only by a successful activate or transfer; callers check it together with
        /// the dialog result.
        /// </summary>
        public bool ActivationSucceeded { get; private set; }

        public ActivateLicenseWindow(LicenseManager licenseManager)
        {
            // The null check runs before InitializeComponent, so no controls are built for an
            // unusable window.
            _licenseManager = licenseManager ?? throw new ArgumentNullException(nameof(licenseManager));

            InitializeComponent();
            // Work waits for Loaded, so the named XAML controls exist before ShowPage touches them
            // and the network call does not hold up construction.
            Loaded += OnLoaded;
        }

        /// <summary>
        /// Home is shown first and prices load afterwards, so the user can move to another page
        /// while the request is still running. The load catches its own exceptions, so none escape
        /// this async void handler.
        /// </summary>
        private async void OnLoaded(object sender, RoutedEventArgs e)
        {
            ShowPage(WizardPage.Home);
            await LoadPurchaseOptionsAsync();
        }

        private enum WizardPage
        {
            Home,
            Activate,
            Purchase,
            Transfer,
            Recover
        }

        /// <summary>
        /// Shows exactly one panel and sets the header for it. Home hides the title graphic. Each
        /// page with a text box focuses it and selects its content, so typing replaces what was
        /// entered on an earlier visit.
        /// </summary>
        private void ShowPage(WizardPage page)
        {
            // Cleared so a message from one page, such as a failed activation, does not carry over
            // to the next.
            StatusText.Text = string.Empty;

            HomePagePanel.Visibility = page == WizardPage.Home ? Visibility.Visible : Visibility.Collapsed;
            ActivatePagePanel.Visibility = page == WizardPage.Activate ? Visibility.Visible : Visibility.Collapsed;
            PurchasePagePanel.Visibility = page == WizardPage.Purchase ? Visibility.Visible : Visibility.Collapsed;
            TransferPagePanel.Visibility = page == WizardPage.Transfer ? Visibility.Visible : Visibility.Collapsed;
            RecoverPagePanel.Visibility = page == WizardPage.Recover ? Visibility.Visible : Visibility.Collapsed;

            // Reset to visible on every call, because the Home case collapses it and other pages
            // would otherwise stay without a graphic.
            PageTitleGraphic.Visibility = Visibility.Visible;

            switch (page)
            {
                case WizardPage.Home:
                    PageTitleText.Text = "Get started";
                    PageSubtitleText.Text = "Choose how you want to continue.";
                    PageTitleGraphic.Visibility = Visibility.Collapsed;
                    break;

                case WizardPage.Activate:
                    PageTitleText.Text = "Activate this computer";
                    PageSubtitleText.Text = "Enter the license key from your email to activate Impression Scribe here.";
                    // The pack URI loads an image built into the application assembly, and a new
                    // BitmapImage is created on each visit.
                    PageTitleGraphic.Source = new BitmapImage(new Uri("pack://application:,,,/Licensing/Images/activate-license-large.png"));
                    LicenseKeyTextBox.Focus();
                    LicenseKeyTextBox.SelectAll();
                    break;

                case WizardPage.Purchase:
                    PageTitleText.Text = "Choose a subscription";
                    PageSubtitleText.Text = "Choose monthly flexibility or save with annual billing.";
                    PageTitleGraphic.Source = new BitmapImage(new Uri("pack://application:,,,/Licensing/Images/choose-plan.png"));
                    break;

                case WizardPage.Transfer:
                    PageTitleText.Text = "Move your license here";
                    PageSubtitleText.Text = "Enter the license key and purchase email for the machine transfer.";
                    PageTitleGraphic.Source = new BitmapImage(new Uri("pack://application:,,,/Licensing/Images/move-license-large.png"));
                    TransferLicenseKeyTextBox.Focus();
                    TransferLicenseKeyTextBox.SelectAll();
                    break;

                case WizardPage.Recover:
                    PageTitleText.Text = "Recover your license key";
                    PageSubtitleText.Text = "We can resend the latest active license email for your purchase address.";
                    PageTitleGraphic.Source = new BitmapImage(new Uri("pack://application:,,,/Licensing/Images/resend-license-key-large.png"));
                    RecoveryEmailTextBox.Focus();
                    RecoveryEmailTextBox.SelectAll();
                    break;
            }
        }

        /// <summary>
        /// Disables both plan buttons and shows placeholders, fetches the options, and picks the
        /// monthly and yearly entries by product code. It then fills both cards and the savings
        /// line. Any exception, including one from the UI updates inside the try, clears both
        /// options and shows the unavailable message instead.
        /// </summary>
        private async System.Threading.Tasks.Task LoadPurchaseOptionsAsync()
        {
            // Both buttons stay disabled until ApplyPurchaseOptionToUi finds an option with a
            // non-blank product code.
            MonthlyPlanButton.IsEnabled = false;
            YearlyPlanButton.IsEnabled = false;

            // Null shows the fallback title and "Unavailable" on each card while the request runs.
            ApplyPurchaseOptionToUi(null, isMonthly: true);
            ApplyPurchaseOptionToUi(null, isMonthly: false);

            try
            {
                // A short-lived client, disposed as soon as the options have been fetched.
                using (var apiClient = new PaymentApiClient(ApiBaseUrl))
                {
                    var response = await apiClient.GetPurchaseOptionsAsync();
                    // A null response or null Options list leaves both options null through the ?.
                    // chain, so both cards keep their fallbacks and stay disabled.
                    var options = response?.Options;

                    // Matching ignores case; if codes repeat, the first match wins, and a missing
                    // code gives null.
                    _monthlyOption = options?.FirstOrDefault(o =>
                        string.Equals(o.ProductCode, "impression_scribe_monthly", StringComparison.OrdinalIgnoreCase));

                    _yearlyOption = options?.FirstOrDefault(o =>
                        string.Equals(o.ProductCode, "impression_scribe_yearly", StringComparison.OrdinalIgnoreCase));
                }

                ApplyPurchaseOptionToUi(_monthlyOption, isMonthly: true);
                ApplyPurchaseOptionToUi(_yearlyOption, isMonthly: false);
                // Runs only after both fields are set, because it reads both prices.
                ApplySavingsText();
            }
            catch
            {
                // Both fields are reset so a partial result from before the failure cannot enable
                // a buy button.
                _monthlyOption = null;
                _yearlyOption = null;

                ApplyPurchaseOptionToUi(null, isMonthly: true);
                ApplyPurchaseOptionToUi(null, isMonthly: false);

                YearlyEquivalentText.Text = string.Empty;
                // The savings text box is reused to show the pricing failure message.
                SaveOnYealyText.Text = "Pricing is temporarily unavailable.";
            }
        }


        /// <summary>
        /// Picks the monthly or yearly set of controls, then fills them from the option, with a
        /// fallback for each field. A null option, or one with a blank DisplayName or PriceDisplay,
        /// shows "Monthly"/"Annual" and "Unavailable". The button is enabled only when a product
        /// code is present, which is the same condition StartPurchase checks.
        /// </summary>
        private void ApplyPurchaseOptionToUi(PurchaseOption option, bool isMonthly)
        {
            var title = isMonthly ? MonthlyPlanTitleText : YearlyPlanTitleText;
            var price = isMonthly ? MonthlyPlanPriceText : YearlyPlanPriceText;
            var billing = isMonthly ? MonthlyPlanBillingText : YearlyPlanBillingText;
            var description = isMonthly ? MonthlyPlanDescriptionText : YearlyPlanDescriptionText;
            var button = isMonthly ? MonthlyPlanButton : YearlyPlanButton;

            var fallbackTitle = isMonthly ? "Monthly" : "Annual";
            var fallbackButtonText = isMonthly ? "Choose monthly" : "Choose annual";

            title.Text = !string.IsNullOrWhiteSpace(option?.DisplayName)
                ? option.DisplayName
                : fallbackTitle;

            price.Text = !string.IsNullOrWhiteSpace(option?.PriceDisplay)
                ? option.PriceDisplay
                : "Unavailable";

            billing.Text = option?.BillingSummary ?? string.Empty;
            description.Text = option?.Description ?? string.Empty;
            
            // The button caption is fixed per plan and never comes from server data.
            button.Content = fallbackButtonText;
            button.ToolTip = option?.Description;
            button.IsEnabled = option != null && !string.IsNullOrWhiteSpace(option.ProductCode);
        }


        /// <summary>
        /// Trims the key and rejects it if blank, then awaits the manager. On success the window
        /// closes; otherwise the server's message is shown, or a generic one if none came back.
        /// Exceptions become status text through GetErrorMessage.
        /// </summary>
        private async void OnActivateClick(object sender, RoutedEventArgs e)
        {
            // A null Text is treated as empty, so the check below also covers it.
            var key = (LicenseKeyTextBox.Text ?? string.Empty).Trim();

            if (string.IsNullOrWhiteSpace(key))
            {
                StatusText.Text = "Please enter a license key.";
                return;
            }

            try
            {
                StatusText.Text = "Activating license...";

                var result = await _licenseManager.ActivateAsync(key);

                if (result != null && result.Success)
                {
                    // The flag is set before DialogResult, so it is already true when the dialog
                    // closes and ShowDialog returns to the caller. Setting DialogResult requires
                    // the window to have been opened with ShowDialog, as LicenseGuard does.
                    ActivationSucceeded = true;
                    DialogResult = true;
                    Close();
                    return;
                }

                // A null result and a result with a blank message both fall back to the generic
                // text.
                StatusText.Text = result != null && !string.IsNullOrWhiteSpace(result.Message)
                    ? result.Message
                    : "Activation failed.";
            }
            catch (Exception ex)
            {
                StatusText.Text = GetErrorMessage(ex, "We couldn't activate your license. Please try again or contact support@store.example.");
            }
        }

        /// <summary>
        /// Checks the key first, then the email, and focuses the first blank field so the user
        /// lands where input is missing. Success closes the dialog the same way activation does.
        /// </summary>
        private async void OnTransferLicenseClick(object sender, RoutedEventArgs e)
        {
            var key = (TransferLicenseKeyTextBox.Text ?? string.Empty).Trim();
            var email = (TransferEmailTextBox.Text ?? string.Empty).Trim();

            if (string.IsNullOrWhiteSpace(key))
            {
                StatusText.Text = "Enter the license key you want to move to this computer.";
                TransferLicenseKeyTextBox.Focus();
                return;
            }

            if (string.IsNullOrWhiteSpace(email))
            {
                StatusText.Text = "Enter the purchase email for that license.";
                TransferEmailTextBox.Focus();
                return;
            }

            try
            {
                StatusText.Text = "Transferring license...";

                var result = await _licenseManager.TransferAsync(key, email);

                if (result != null && result.Success)
                {
                    ActivationSucceeded = true;

                    // Update the visible fields so they align with the transferred license
                    LicenseKeyTextBox.Text = key.ToUpperInvariant();
                    // The email also goes into the recovery box, which StartPurchase reads first.
                    RecoveryEmailTextBox.Text = email;

                    DialogResult = true;
                    Close();
                    return;
                }

                StatusText.Text = result != null && !string.IsNullOrWhiteSpace(result.Message)
                    ? result.Message
                    : "Transfer failed.";
            }
            catch (Exception ex)
            {
                StatusText.Text = GetErrorMessage(ex, "We couldn't move your license. Please try again or contact support@store.example.");
            }
        }

        /// <summary>
        /// Uses the recovery box both as the email source and as the box to focus if it is blank.
        /// </summary>
        private async void OnResendLicenseClick(object sender, RoutedEventArgs e)
        {
            await ResendLicenseToEmailAsync((RecoveryEmailTextBox.Text ?? string.Empty).Trim(), RecoveryEmailTextBox);
        }

        /// <summary>
        /// Takes the text box as a parameter so a blank email focuses whichever field supplied it.
        /// Whatever the server returns is shown, or a neutral message if no text came back. The
        /// call never closes the window and never changes the license state.
        /// </summary>
        private async System.Threading.Tasks.Task ResendLicenseToEmailAsync(string email, System.Windows.Controls.TextBox targetTextBox)
        {
            if (string.IsNullOrWhiteSpace(email))
            {
                StatusText.Text = "Enter your purchase email address to resend the license.";
                targetTextBox.Focus();
                return;
            }

            try
            {
                StatusText.Text = "Sending recovery email...";

                // A fresh client per send, disposed once the reply has been read.
                using (var apiClient = new PaymentApiClient(ApiBaseUrl))
                {
                    var result = await apiClient.ResendLicenseAsync(new ResendLicenseRequest
                    {
                        Email = email
                    });

                    StatusText.Text = result != null && !string.IsNullOrWhiteSpace(result.Message)
                        ? result.Message
                        : "If a matching active license exists, it has been emailed.";
                }
            }
            catch (Exception ex)
            {
                StatusText.Text = GetErrorMessage(ex, "We couldn't send the recovery email. Please try again or contact support@store.example.");
            }
        }



        /// <summary>
        /// Maps known exception types to user text. PaymentServiceException passes its own message
        /// through. TaskCanceledException is reported as a timeout, and HttpRequestException as a
        /// connection problem. Any other exception gets the caller's fallback. The is checks also
        /// match subclasses, so a derived HTTP exception still gets the connection message.
        /// </summary>
        private static string GetErrorMessage(Exception error, string fallback)
        {
            if (error is PaymentServiceException)
                return error.Message;

            if (error is System.Threading.Tasks.TaskCanceledException)
                return "The request timed out. Please try again.";

            if (error is HttpRequestException)
                return "We couldn't connect to the licensing service. Check your internet connection and try again.";

            return fallback;
        }

        /// <summary>
        /// The navigation handlers only switch pages and reset no fields, so text typed on a page
        /// is still there when the user comes back.
        /// </summary>
        private void OnGoToActivatePageClick(object sender, RoutedEventArgs e)
        {
            ShowPage(WizardPage.Activate);
        }

        private void OnGoToPurchasePageClick(object sender, RoutedEventArgs e)
        {
            ShowPage(WizardPage.Purchase);
        }

        private void OnGoToTransferPageClick(object sender, RoutedEventArgs e)
        {
            ShowPage(WizardPage.Transfer);
        }

        private void OnGoToRecoverPageClick(object sender, RoutedEventArgs e)
        {
            ShowPage(WizardPage.Recover);
        }

        private void OnBackToHomeClick(object sender, RoutedEventArgs e)
        {
            ShowPage(WizardPage.Home);
        }

        /// <summary>
        /// UseShellExecute is needed so the mailto URI opens in the default mail handler instead of
        /// being run as a file. If no handler exists, the exception is swallowed and a text hint is
        /// shown.
        /// </summary>
        private void OnReportIssueClick(object sender, RoutedEventArgs e)
        {
            try
            {
                Process.Start(new ProcessStartInfo
                {
                    FileName = "mailto:support@store.example?subject=Impression%20Scribe%20Licensing%20Issue",
                    UseShellExecute = true
                });
            }
            catch
            {
                StatusText.Text = "Please email support@store.example if you need help.";
            }
        }

        /// <summary>
        /// Passes the cached option, which may still be null if prices failed or have not loaded
        /// yet.
        /// </summary>
        private void OnBuyMonthlyClick(object sender, RoutedEventArgs e)
        {
            StartPurchase(_monthlyOption);
        }

        private void OnBuyYearlyClick(object sender, RoutedEventArgs e)
        {
            StartPurchase(_yearlyOption);
        }

        /// <summary>
        /// Rejects a missing option, then builds a payment request with a fresh order id and a
        /// best-effort email. It then runs the payment window modally. After a successful payment
        /// it moves to the Activate page, so the emailed key can be entered without leaving the
        /// dialog.
        /// </summary>
        private void StartPurchase(PurchaseOption option)
        {
            if (option == null || string.IsNullOrWhiteSpace(option.ProductCode))
            {
                StatusText.Text = "Purchase option is not available right now.";
                return;
            }

            // "N" formats the Guid as 32 hex digits with no hyphens, which are then upper-cased,
            // so each purchase gets a new id.
            var orderId = Guid.NewGuid().ToString("N").ToUpperInvariant();

            // The recovery email is preferred and the transfer email is the fallback; both may be
            // blank, in which case an empty email is sent.
            var purchaseEmail =
                (RecoveryEmailTextBox.Text ?? string.Empty).Trim();

            if (string.IsNullOrWhiteSpace(purchaseEmail))
            {
                purchaseEmail = (TransferEmailTextBox.Text ?? string.Empty).Trim();
            }

            var request = new StartPaymentRequest
            {
                OrderId = orderId,
                ProductCode = option.ProductCode,
                CustomerReference = "Impression Smart Studio",
                Email = purchaseEmail
            };

            // The payment window gets its own client, along with the success and cancel URL
            // prefixes it watches for, and this window as its owner.
            var window = new PaymentWindow(
                new PaymentApiClient(ApiBaseUrl),
                request,
                successUrlPrefix: "https://store.example/api/payment-success.php",
                cancelUrlPrefix: "https://store.example/api/payment-cancel.php")
            {
                Owner = this
            };

            // Blocks until the payment window closes; only PaymentSucceeded is read afterwards.
            window.ShowDialog();

            if (window.PaymentSucceeded)
            {
                MessageBox.Show(
                    this,
                    "Purchase completed successfully.\n\nYour license key has been emailed to you.",
                    "Purchase Complete",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);

                ShowPage(WizardPage.Activate);
            }
        }


        /// <summary>
        /// Closes with a false result; ActivationSucceeded keeps whatever value it had, which is
        /// false unless an activation or transfer succeeded.
        /// </summary>
        private void OnCancelClick(object sender, RoutedEventArgs e)
        {
            DialogResult = false;
            Close();
        }

        /// <summary>
        /// Keeps only digits and '.' and parses with the invariant culture. For example, "$1,299.00
        /// / year" becomes "1299.00", which parses to 1299.00. Blank input returns null, and so
        /// does text that leaves nothing parsable, such as "Free" giving an empty string or
        /// "1.2.3".
        /// </summary>
        private decimal? ParsePrice(string priceDisplay)
        {
            if (string.IsNullOrWhiteSpace(priceDisplay))
            {
                return null;
            }

            var digits = new string((priceDisplay ?? string.Empty)
                .Where(c => char.IsDigit(c) || c == '.')
                .ToArray());

            if (decimal.TryParse(digits, NumberStyles.Number, CultureInfo.InvariantCulture, out var value))
            {
                return value;
            }

            return null;
        }

        /// <summary>
        /// Clears both lines, then needs both prices to parse and the monthly price to be positive.
        /// It divides the yearly price by 12 and compares the result with the monthly price. For
        /// example, monthly 12 and yearly 120 give 10/month; 1 - 10/12 = 0.1667, which rounds to
        /// 17, so the line reads "Save 17%".
        /// </summary>
        private void ApplySavingsText()
        {
            YearlyEquivalentText.Text = string.Empty;
            SaveOnYealyText.Text = string.Empty;

            var monthlyMonthEquivalent = ParsePrice(_monthlyOption?.PriceDisplay);
            var yearlyTotal = ParsePrice(_yearlyOption?.PriceDisplay);

            if (!monthlyMonthEquivalent.HasValue || !yearlyTotal.HasValue)
            {
                return;
            }

            // Dividing by the monthly price below needs it to be above zero, so zero or negative
            // values stop here.
            if ((monthlyMonthEquivalent ?? 0m) <= 0m)
            {
                return;
            }

            var roundedYealyMonthlyTotalCost = yearlyTotal.Value / 12;
            // C2 formats with the current culture's currency symbol, not the symbol shown in
            // PriceDisplay.
            YearlyEquivalentText.Text = string.Format("{0:C2}/month equivalent", roundedYealyMonthlyTotalCost);

            // decimal Math.Round defaults to banker's rounding, so an exact 12.5 becomes 12.
            var roundedTotalSavingsPercent = (int)Math.Round((1m - (roundedYealyMonthlyTotalCost / monthlyMonthEquivalent.Value)) * 100m);
            // When the yearly price works out equal to or above twelve months, the percent is zero
            // or negative and no savings line is shown.
            if (roundedTotalSavingsPercent > 0)
            {
                SaveOnYealyText.Text = string.Format("Save {0}% compared to monthly billing.", roundedTotalSavingsPercent);
            }
        }
    }
}
