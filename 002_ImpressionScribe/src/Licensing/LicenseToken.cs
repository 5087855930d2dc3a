/*
 * A signed license token made of a payload and a signature string.
 */
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public class LicenseToken
    {
        [JsonProperty("payload")]
        public LicenseTokenPayload Payload { get; set; }

        [JsonProperty("signature")]
        public string Signature { get; set; }
    }

    public class LicenseTokenPayload
    {
        /// <summary>
        /// The Order values fix the sequence in which Json.NET writes the payload properties, from
        /// version through expiresOnUtc. Serializing the same values therefore always gives the
        /// same key order. All the dates are kept as strings.
        /// </summary>
        [JsonProperty("version", Order = 1)]
        public int Version { get; set; }

        [JsonProperty("licenseKey", Order = 2)]
        public string LicenseKey { get; set; }

        [JsonProperty("machineHash", Order = 3)]
        public string MachineHash { get; set; }

        [JsonProperty("issuedAtUtc", Order = 4)]
        public string IssuedAtUtc { get; set; }

        [JsonProperty("validUntilUtc", Order = 5)]
        public string ValidUntilUtc { get; set; }

        [JsonProperty("expiresOnUtc", Order = 6)]
        public string ExpiresOnUtc { get; set; }
    }
}
