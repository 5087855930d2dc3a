/*
 * Json.NET body asking the server whether a license key is valid for a machine.
 */
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public class CheckLicenseRequest
    {
        [JsonProperty("licenseKey")]
        public string LicenseKey { get; set; }

        [JsonProperty("machineId")]
        public string MachineId { get; set; }
    }
}
