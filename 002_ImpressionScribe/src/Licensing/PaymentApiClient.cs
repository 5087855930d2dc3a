/*
 * Wraps the licensing and payment web service: each call POSTs a JSON body to a PHP endpoint under
 * one base URL and reads the JSON reply into a response class. The license and lookup calls go
 * through PostAsync. It turns a non-success status into a PaymentServiceException whose
 * user-facing text is chosen from the server's "message" field, and an empty or unparseable body
 * into an InvalidOperationException. StartPaymentAsync has its own path with a different error
 * form. The request and response classes at the end fix the JSON field names through JsonProperty
 * attributes.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.Licensing
{
    /// <summary>
    /// A catch for this type receives only the mapped user-facing messages, while a catch for
    /// InvalidOperationException also receives it.
    /// </summary>
    internal sealed class PaymentServiceException : InvalidOperationException
    {
        public PaymentServiceException(string message)
            : base(message)
        {
        }
    }

    public sealed class PaymentApiClient : IDisposable
    {
        private readonly HttpClient _httpClient;
        private readonly string _apiBaseUrl;

        public PaymentApiClient(string apiBaseUrl)
        {
            if (string.IsNullOrWhiteSpace(apiBaseUrl))
            {
                throw new ArgumentNullException(nameof(apiBaseUrl));
            }

            // Trailing slashes are removed so endpoint paths join with exactly one slash; a base
            // ending in "/api/" becomes "/api".
            _apiBaseUrl = apiBaseUrl.TrimEnd('/');
            // One HttpClient per instance with a 20-second timeout; a timed-out request ends in an
            // exception, which LicenseManager's startup check treats as offline.
            _httpClient = new HttpClient
            {
                Timeout = TimeSpan.FromSeconds(20)
            };
        }

        /// <summary>
        /// Unlike PostAsync, a failure status throws a plain InvalidOperationException holding the
        /// status code, reason and raw body. An empty or "null" body returns null instead of
        /// throwing, and JSON errors come from the serializer unwrapped.
        /// </summary>
        public async Task<StartPaymentResponse> StartPaymentAsync(StartPaymentRequest request)
        {
            string url = $"{_apiBaseUrl}/start-payment.php";
            string json = JsonConvert.SerializeObject(request);

            using (var content = new StringContent(json, Encoding.UTF8, "application/json"))
            using (HttpResponseMessage response = await _httpClient.PostAsync(url, content).ConfigureAwait(false))
            {
                // The body is read before the status check so error text can go into the
                // exception.
                string responseText = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

                if (!response.IsSuccessStatusCode)
                {
                    throw new InvalidOperationException(
                        $"Start payment failed. HTTP {(int)response.StatusCode} ({response.ReasonPhrase}){Environment.NewLine}{Environment.NewLine}{responseText}");
                }

                StartPaymentResponse result =
                    JsonConvert.DeserializeObject<StartPaymentResponse>(responseText);

                return result;
            }
        }

        public async Task<OrderStatusResponse> GetOrderStatusAsync(string orderId)
        {
            var request = new OrderStatusRequest
            {
                OrderId = orderId
            };

            return await PostAsync<OrderStatusRequest, OrderStatusResponse>(
                "get-status.php",
                request).ConfigureAwait(false);
        }

        public async Task<ActivateLicenseResponse> ActivateLicenseAsync(ActivateLicenseRequest request)
        {
            return await PostAsync<ActivateLicenseRequest, ActivateLicenseResponse>(
                "activate-license.php",
                request).ConfigureAwait(false);
        }

        public async Task<CheckLicenseResponse> CheckLicenseAsync(CheckLicenseRequest request)
        {
            return await PostAsync<CheckLicenseRequest, CheckLicenseResponse>(
                "check-license.php",
                request).ConfigureAwait(false);
        }

        public async Task<TransferLicenseResponse> TransferLicenseAsync(TransferLicenseRequest request)
        {
            return await PostAsync<TransferLicenseRequest, TransferLicenseResponse>(
                "transfer-license.php",
                request).ConfigureAwait(false);
        }

        /// <summary>
        /// Sends an empty JSON object as the body.
        /// </summary>
        public async Task<GetPurchaseOptionsResponse> GetPurchaseOptionsAsync()
        {
            return await PostAsync<object, GetPurchaseOptionsResponse>(
                "get-purchase-options.php",
                new { }).ConfigureAwait(false);
        }

        public async Task<ResendLicenseResponse> ResendLicenseAsync(ResendLicenseRequest request)
        {
            return await PostAsync<ResendLicenseRequest, ResendLicenseResponse>(
                "resend-license.php",
                request).ConfigureAwait(false);
        }

        public async Task<BillingPortalSessionResponse> CreateBillingPortalSessionAsync(BillingPortalSessionRequest request)
        {
            return await PostAsync<BillingPortalSessionRequest, BillingPortalSessionResponse>(
                "create-billing-portal-session.php",
                request).ConfigureAwait(false);
        }

        /// <summary>
        /// Checks run in order: HTTP status, then empty body, then JSON parsing, so an error reply
        /// never reaches the parser.
        /// </summary>
        private async Task<TResponse> PostAsync<TRequest, TResponse>(string endpoint, TRequest request)
            where TResponse : class, new()
        {
            string url = $"{_apiBaseUrl}/{endpoint}";
            string json = JsonConvert.SerializeObject(request);

            using (var content = new StringContent(json, Encoding.UTF8, "application/json"))
            using (HttpResponseMessage response = await _httpClient.PostAsync(url, content).ConfigureAwait(false))
            {
                string responseText = await response.Content.ReadAsStringAsync().ConfigureAwait(false);

                if (!response.IsSuccessStatusCode)
                {
                    throw CreateServiceException(responseText, (int)response.StatusCode);
                }

                if (string.IsNullOrWhiteSpace(responseText))
                {
                    throw new InvalidOperationException($"Empty response from {endpoint}.");
                }

                // Malformed JSON and a body that deserializes to null both end here as an
                // InvalidOperationException naming the endpoint and carrying the raw body, with
                // the original exception kept as inner.
                try
                {
                    TResponse result = JsonConvert.DeserializeObject<TResponse>(responseText);
                    if (result == null)
                    {
                        throw new InvalidOperationException(
                            $"JSON deserialized to null for {endpoint}.{Environment.NewLine}{Environment.NewLine}Response:{Environment.NewLine}{responseText}");
                    }

                    return result;
                }
                catch (Exception ex)
                {
                    throw new InvalidOperationException(
                        $"Failed to parse JSON response from {endpoint}.{Environment.NewLine}{Environment.NewLine}Response:{Environment.NewLine}{responseText}",
                        ex);
                }
            }
        }

        /// <summary>
        /// Matches the server's "message" text exactly and case-sensitively, so any change in the
        /// server's wording falls to the default. A body that is not JSON leaves errorCode null,
        /// which also takes the default; there a 429 status gets the retry-later text and every
        /// other status gets the generic text.
        /// </summary>
        private static PaymentServiceException CreateServiceException(string responseText, int statusCode)
        {
            string errorCode = null;
            try
            {
                JObject errorResponse = JObject.Parse(responseText);
                // A reply without a "message" field gives null here.
                errorCode = (string)errorResponse["message"];
            }
            catch (JsonException)
            {
            }

            string message;
            switch (errorCode)
            {
                // Two server wordings map to the same message.
                case "License is already activated on another machine":
                case "License was activated on another machine":
                    message = "This license is already activated on another computer. Go back and choose \"Move your license here\" to transfer it.";
                    break;
                case "License not found":
                    message = "We couldn't find that license. Check the key in your purchase email and try again.";
                    break;
                case "License not active":
                case "License is not active":
                    message = "This license is no longer active. Use an active license or contact support@scribe-help.example for help.";
                    break;
                case "License expired":
                    message = "This license has expired. Renew your subscription or use an active license.";
                    break;
                case "Purchase email does not match this license":
                    message = "That email doesn't match this license. Enter the email address used for the purchase.";
                    break;
                case "This license was moved recently. Please wait before transferring again.":
                    message = "This license was moved recently. Please try again later, or contact support@scribe-help.example if you need help moving it now.";
                    break;
                case "This license has reached its transfer limit for now. Please contact support if you need help.":
                    message = "This license has reached its transfer limit. Contact support@scribe-help.example for help.";
                    break;
                default:
                    message = statusCode == 429
                        ? "Too many attempts. Please wait before trying again."
                        : "We couldn't complete your request. Please try again later. If the problem continues, contact support@scribe-help.example.";
                    break;
            }

            return new PaymentServiceException(message);
        }

        /// <summary>
        /// Disposes the shared HttpClient, after which every call on this instance fails.
        /// LicenseManager does not call this.
        /// </summary>
        public void Dispose()
        {
            _httpClient.Dispose();
        }
    }

    /// <summary>
    /// Sent only by StartPaymentAsync; these requests use camelCase names, unlike the license
    /// responses below.
    /// </summary>
    public class StartPaymentRequest
    {
        [JsonProperty("orderId")]
        public string OrderId { get; set; }

        [JsonProperty("productCode")]
        public string ProductCode { get; set; }

        [JsonProperty("customerReference")]
        public string CustomerReference { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }
    }

    /// <summary>
    /// Error is filled only when the server sends it; this client never checks it.
    /// </summary>
    public class StartPaymentResponse
    {
        [JsonProperty("sessionId")]
        public string SessionId { get; set; }

        [JsonProperty("url")]
        public string Url { get; set; }

        [JsonProperty("error")]
        public string Error { get; set; }
    }

    public class OrderStatusRequest
    {
        [JsonProperty("orderId")]
        public string OrderId { get; set; }
    }

    /// <summary>
    /// Status is passed through as received; nothing here compares it.
    /// </summary>
    public class OrderStatusResponse
    {
        [JsonProperty("orderId")]
        public string OrderId { get; set; }

        [JsonProperty("status")]
        public string Status { get; set; }

        [JsonProperty("error")]
        public string Error { get; set; }
    }

    /// <summary>
    /// SortOrder is 0 when the field is missing; this client does no sorting.
    /// </summary>
    public class PurchaseOption
    {
        [JsonProperty("productCode")]
        public string ProductCode { get; set; }

        [JsonProperty("displayName")]
        public string DisplayName { get; set; }

        [JsonProperty("priceDisplay")]
        public string PriceDisplay { get; set; }

        [JsonProperty("billingSummary")]
        public string BillingSummary { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("sortOrder")]
        public int SortOrder { get; set; }
    }

    /// <summary>
    /// Options is null when the field is missing, and Success is false.
    /// </summary>
    public class GetPurchaseOptionsResponse
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("options")]
        public List<PurchaseOption> Options { get; set; }
    }

    public class ResendLicenseRequest
    {
        [JsonProperty("email")]
        public string Email { get; set; }
    }

    public class ResendLicenseResponse
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }
    }

    public class TransferLicenseRequest
    {
        [JsonProperty("licenseKey")]
        public string LicenseKey { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("machineId")]
        public string MachineId { get; set; }
    }

    /// <summary>
    /// Uses snake_case wire names, unlike the camelCase requests. Missing booleans are false.
    /// ExpiresOn and CancelAt stay strings here; LicenseManager parses them into UTC when it saves
    /// the cache.
    /// </summary>
    public class TransferLicenseResponse
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("expires_on")]
        public string ExpiresOn { get; set; }

        /// <summary>
        /// Stored in the cache and later re-serialized for offline signature checks, so its payload
        /// must deserialize without losing or reordering fields.
        /// </summary>
        [JsonProperty("license_token")]
        public LicenseToken LicenseToken { get; set; }

        [JsonProperty("licensed_to")]
        public string LicensedTo { get; set; }

        [JsonProperty("organization")]
        public string Organization { get; set; }

        [JsonProperty("can_manage_subscription")]
        public bool CanManageSubscription { get; set; }

        [JsonProperty("cancel_at_period_end")]
        public bool CancelAtPeriodEnd { get; set; }

        [JsonProperty("cancel_at")]
        public string CancelAt { get; set; }
    }

    /// <summary>
    /// Carries the same key and machine ID pair as the license requests.
    /// </summary>
    public class BillingPortalSessionRequest
    {
        [JsonProperty("licenseKey")]
        public string LicenseKey { get; set; }

        [JsonProperty("machineId")]
        public string MachineId { get; set; }
    }

    public class BillingPortalSessionResponse
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("url")]
        public string Url { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }
    }
}
