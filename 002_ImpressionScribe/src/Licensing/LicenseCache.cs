/*
 * Stored record of the last license verification, serialized by Json.NET with camelCase keys. The
 * server replies carry dates as strings, while this record uses nullable DateTime values, so an
 * absent date reads back as null. LastStatus is free text.
 */
using System;
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public class LicenseCache
    {
        [JsonProperty("licenseKey")]
        public string LicenseKey { get; set; }

        [JsonProperty("lastVerifiedUtc")]
        public DateTime? LastVerifiedUtc { get; set; }

        [JsonProperty("expiresOnUtc")]
        public DateTime? ExpiresOnUtc { get; set; }

        [JsonProperty("lastStatus")]
        public string LastStatus { get; set; }

        [JsonProperty("licenseToken")]
        public LicenseToken LicenseToken { get; set; }

        [JsonProperty("licensedTo")]
        public string LicensedTo { get; set; }

        [JsonProperty("organization")]
        public string Organization { get; set; }

        [JsonProperty("canManageSubscription")]
        public bool CanManageSubscription { get; set; }

        [JsonProperty("cancelAtPeriodEnd")]
        public bool CancelAtPeriodEnd { get; set; }

        [JsonProperty("cancelAtUtc")]
        public DateTime? CancelAtUtc { get; set; }
    }

    /// <summary>
    /// Outcome of a startup check. LicenseGuard reads only AllowedToRun; the message and the cache
    /// snapshot are carried alongside it.
    /// </summary>
    public class LicenseCheckResult
    {
        public bool AllowedToRun { get; set; }
        public string Message { get; set; }
        public LicenseCache Cache { get; set; }
    }
}
