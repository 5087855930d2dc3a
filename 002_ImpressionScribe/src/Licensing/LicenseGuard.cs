/*
 * Startup gate that asks LicenseManager to check the license. If the check does not allow the
 * program to run, it shows the activation dialog, and if that does not end in a successful
 * activation it shuts the application down. A true result means the program may continue. Every
 * failure path, including an exception from any step, shows a message box and calls Shutdown(1)
 * before returning false. IsExpired compares the current UTC time against a fixed UTC instant.
 */
using System;
using System.Windows;

namespace ImpressionScribe.Licensing
{
    internal static class LicenseGuard
    {
        private static readonly string ApiBaseUrl = Properties.Settings.Default.LicenseServerUrl;

        /// <summary>
        /// Built with a zero offset, so its ticks count UTC time and compare directly with
        /// DateTimeOffset.UtcNow.Ticks.
        /// </summary>
        private static readonly long ExpirationTicks = new DateTimeOffset(2027, 1, 1, 0, 0, 0, TimeSpan.Zero).Ticks;

        public static bool IsExpired()
        {
            // Returns true at the cutoff instant itself and at any time after it.
            return DateTimeOffset.UtcNow.Ticks >= ExpirationTicks;
        }

        public static async System.Threading.Tasks.Task<bool> EnforceAsync(
            Window owner = null)
        {
            try
            {
                using (var apiClient = new PaymentApiClient(ApiBaseUrl))
                {
                    var licenseManager = new LicenseManager(apiClient, 24);
                    var licenseCheckResult = await licenseManager.CheckLicenseOnStartupAsync();

                    if (licenseCheckResult.AllowedToRun)
                    {
                        return true;
                    }

                    // The dialog is shown inside the using block, so the client held by
                    // licenseManager is not disposed until the dialog has closed.
                    var activationWindow = new ActivateLicenseWindow(licenseManager);
                    if (owner != null)
                    {
                        activationWindow.Owner = owner;
                    }

                    var activationResult = activationWindow.ShowDialog();
                    // Both the true dialog result and the window's own flag are needed; Cancel or
                    // closing the window gives false or null.
                    if (activationResult == true && activationWindow.ActivationSucceeded)
                    {
                        return true;
                    }

                    MessageBox.Show(
                        "A valid license is required to start Impression Scribe.",
                        "License Required",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning);

                    // Exit code 1 marks a refused start; the false return lets the caller stop its
                    // own startup work too.
                    Application.Current.Shutdown(1);
                    return false;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(
                    "Unable to verify the license.\n\n" + ex.Message,
                    "License Error",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);

                Application.Current.Shutdown(1);
                return false;
            }
        }
    }
}
