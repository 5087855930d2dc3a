/*
 * A WPF about window that uses itself as its DataContext to show product name, company, version,
 * the current database session ID and license details. The license details come from a cached
 * license snapshot read once when the window is constructed. Buttons open a help topic, a support
 * mail draft, web pages, and a billing portal link that is requested from the payment API. Every
 * external link goes through OpenExternalUrl, which reports failures in a message box instead of
 * throwing.
 */
using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows;
using ImpressionScribe.Licensing;

namespace ImpressionScribe.Dialogs
{
    public partial class AboutDialog : Window
    {
        private const string SupportEmail = "support@vendor.example";
        private const string WebsiteUrl = "https://www.vendor.example/";
        private const string PrivacyPolicyUrl = "https://www.vendor.example/api/privacy-policy.html";
        /// <summary>
        /// Read from settings once, when the class is first used, so later changes to the setting
        /// are not seen by this dialog.
        /// </summary>
        private static readonly string ApiBaseUrl = Properties.Settings.Default.LicenseServerUrl;
        /// <summary>
        /// Its attributes supply Product, Company and Version.
        /// </summary>
        private readonly Assembly _applicationAssembly;
        /// <summary>
        /// A snapshot taken at construction that may be null; members that read it check for null
        /// first, and FormatValidLicenseStatus is only reached after LicenseStatus has made that
        /// check.
        /// </summary>
        private readonly LicenseCache _licenseCache;

        public AboutDialog()
        {
            // GetEntryAssembly can return null, for example when managed code is hosted from
            // unmanaged code, so the executing assembly is the fallback.
            _applicationAssembly = Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly();
            _licenseCache = LicenseManager.LoadCachedLicense();
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            // Owner is set before the window is shown so that CenterOwner can position it relative
            // to the main window.
            Owner = Application.Current.MainWindow;

            InitializeComponent();
            // Set after InitializeComponent so the XAML bindings resolve against these properties;
            // nothing here raises change notifications, so each value is read when its binding is
            // evaluated.
            DataContext = this;
        }

        public string AboutTitle => "About " + Product;

        /// <summary>
        /// Falls back to the assembly's simple name when no product attribute is present.
        /// </summary>
        public string Product =>
            GetAttribute<AssemblyProductAttribute>()?.Product ?? _applicationAssembly.GetName().Name;

        public string Company =>
            GetAttribute<AssemblyCompanyAttribute>()?.Company ?? string.Empty;

        public string Version
        {
            get
            {
                // Fallback order is informational version, then file version, then product
                // version, then "Unknown".
                var informationalVersion = GetAttribute<AssemblyInformationalVersionAttribute>()?.InformationalVersion;
                if (!string.IsNullOrWhiteSpace(informationalVersion))
                    return informationalVersion;

                var fileVersionInfo = FileVersionInfo.GetVersionInfo(_applicationAssembly.Location);
                return fileVersionInfo.FileVersion ?? fileVersionInfo.ProductVersion ?? "Unknown";
            }
        }

        public string SessionID =>
            StateData.Database?.SessionID ?? "No active database.";

        public string LicenseStatus
        {
            get
            {
                // The checks run in order: no key gives "Not activated", and a past UTC expiry
                // gives "Expired" whatever LastStatus says, so an expired cache with LastStatus
                // "Valid" still shows "Expired".
                if (_licenseCache == null || string.IsNullOrWhiteSpace(_licenseCache.LicenseKey))
                    return "Not activated";

                if (_licenseCache.ExpiresOnUtc.HasValue && _licenseCache.ExpiresOnUtc.Value < DateTime.UtcNow)
                    return "Expired";

                switch (_licenseCache.LastStatus)
                {
                    case "Valid":
                        return FormatValidLicenseStatus("Licensed");
                    case "OfflineGrace":
                        return FormatValidLicenseStatus("Licensed (offline verification)");
                    case "Invalid":
                        return "Invalid license";
                    // Any other LastStatus value, including null, is treated as not yet verified.
                    default:
                        return "License status pending verification";
                }
            }
        }

        public string LicenseOwner
        {
            get
            {
                if (_licenseCache == null)
                    return "No license owner information is available.";

                var hasLicensedTo = !string.IsNullOrWhiteSpace(_licenseCache.LicensedTo);
                var hasOrganization = !string.IsNullOrWhiteSpace(_licenseCache.Organization);

                // Whitespace-only names count as missing; when both are present they are joined
                // with a dash.
                if (hasLicensedTo && hasOrganization)
                    return "Licensed to " + _licenseCache.LicensedTo + " — " + _licenseCache.Organization;

                if (hasLicensedTo)
                    return "Licensed to " + _licenseCache.LicensedTo;

                if (hasOrganization)
                    return "Licensed to " + _licenseCache.Organization;

                return "License owner information was not provided by the license service.";
            }
        }

        /// <summary>
        /// Uses the same key check as OnManageSubscriptionClick, so the button is only visible when
        /// the handler would actually send a request.
        /// </summary>
        public Visibility ManageSubscriptionVisibility =>
            _licenseCache != null && _licenseCache.CanManageSubscription && !string.IsNullOrWhiteSpace(_licenseCache.LicenseKey)
                ? Visibility.Visible
                : Visibility.Collapsed;

        private string FormatValidLicenseStatus(string status)
        {
            // The expiry is converted from UTC to local time and formatted as a short date in the
            // current culture, giving "Licensed through <short date>"; with no expiry the status
            // text is returned unchanged.
            var formatted = _licenseCache.ExpiresOnUtc.HasValue
                ? status + " through " + _licenseCache.ExpiresOnUtc.Value.ToLocalTime().ToString("d")
                : status;

            return _licenseCache.CancelAtPeriodEnd
                ? formatted + Environment.NewLine + "Automatic renewal is off."
                : formatted;
        }

        private void OnHelpClick(object sender, RoutedEventArgs e)
        {
            HelpProvider.ShowHelpTopic("getting-started");
        }

        private void OnSupportClick(object sender, RoutedEventArgs e)
        {
            // The subject is already percent-encoded for the mailto URI.
            OpenExternalUrl("mailto:" + SupportEmail + "?subject=Impression%20Scribe%20Support");
        }

        private void OnWebsiteClick(object sender, RoutedEventArgs e)
        {
            OpenExternalUrl(WebsiteUrl);
        }

        private void OnPrivacyPolicyClick(object sender, RoutedEventArgs e)
        {
            OpenExternalUrl(PrivacyPolicyUrl);
        }

        /// <summary>
        /// The button stays disabled while the request runs so repeated clicks cannot start
        /// parallel sessions; the finally block re-enables it on success, early return and
        /// exception alike.
        /// </summary>
        private async void OnManageSubscriptionClick(object sender, RoutedEventArgs e)
        {
            if (_licenseCache == null || string.IsNullOrWhiteSpace(_licenseCache.LicenseKey))
                return;

            ManageSubscriptionButton.IsEnabled = false;
            try
            {
                // The client is disposed once the portal URL has been opened or the failure has
                // been reported.
                using (var apiClient = new PaymentApiClient(ApiBaseUrl))
                {
                    var request = new BillingPortalSessionRequest
                    {
                        LicenseKey = _licenseCache.LicenseKey,
                        MachineId = MachineIdentity.GetOrCreateMachineId()
                    };

                    var response = await apiClient.CreateBillingPortalSessionAsync(request);
                    // A null response, Success false, or an empty Url all count as unavailable;
                    // any message supplied by the server is shown in preference to the generic
                    // text.
                    if (response == null || !response.Success || string.IsNullOrWhiteSpace(response.Url))
                    {
                        MessageBox.Show(
                            this,
                            response?.Message ?? "Subscription management is not available right now.",
                            "Manage Subscription",
                            MessageBoxButton.OK,
                            MessageBoxImage.Information);

                        return;
                    }

                    OpenExternalUrl(response.Url);
                }
            }
            catch (Exception exception)
            {
                // Network and server errors are caught here because an exception escaping an async
                // void handler would reach the dispatcher unhandled.
                MessageBox.Show(
                    this,
                    "Subscription management could not be opened.\n\n" + exception.Message,
                    "Manage Subscription",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }
            finally
            {
                ManageSubscriptionButton.IsEnabled = true;
            }
        }

        private void OpenExternalUrl(string url)
        {
            try
            {
                // UseShellExecute must be true for a URL or mailto target to open in its default
                // handler; on .NET Core its default is false, and the call would fail.
                Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
            }
            catch (Exception exception)
            {
                MessageBox.Show(
                    this,
                    "The link could not be opened.\n\n" + exception.Message,
                    "Unable to Open Link",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information);
            }
        }

        /// <summary>
        /// Returns null when the attribute is absent, which is why every caller supplies a ??
        /// fallback.
        /// </summary>
        private T GetAttribute<T>() where T : Attribute
        {
            return _applicationAssembly.GetCustomAttribute<T>();
        }
    }
}
