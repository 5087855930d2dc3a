/*
 * Json.NET maps the server's snake_case activation reply onto this object. Success and Message
 * carry the outcome, and the expiry and cancellation dates arrive as unparsed strings.
 */
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public class ActivateLicenseResponse
    {
        [JsonProperty("success")]
        public bool Success { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("expires_on")]
        public string ExpiresOn { get; set; }

        /// <summary>
        /// Nested token object with a payload and a signature string, the same shape the check
        /// reply carries.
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
}
