/*
 * Json.NET reply to a license check. It has the same fields as the activation reply, but Valid
 * takes the place of Success. Expiry and cancellation dates stay unparsed strings, and the signed
 * token travels in license_token.
 */
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public class CheckLicenseResponse
    {
        [JsonProperty("valid")]
        public bool Valid { get; set; }

        [JsonProperty("message")]
        public string Message { get; set; }

        [JsonProperty("expires_on")]
        public string ExpiresOn { get; set; }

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
