/*
 * Json.NET body sent to the license server to activate a key for a machine.
 */
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public class ActivateLicenseRequest
    {
        [JsonProperty("licenseKey")]
        public string LicenseKey { get; set; }

        [JsonProperty("machineId")]
        public string MachineId { get; set; }
    }
}
