/*
 * Keeps the license state as an indented JSON file in the user's local application data folder and
 * moves it between the server and the app. Activation and transfer trim and upper-case the key,
 * send it with this machine's ID through PaymentApiClient, and only on a successful reply merge
 * the result into the cache through SaveSuccessfulLicenseState. The startup check reads the cache,
 * asks the server, and writes back Valid or Invalid. When the server call or a save inside it
 * throws, the check falls back to LicenseTokenVerifier's offline check of the cached signed token.
 * Each write loads the whole file, changes some fields and saves it again, so fields a step does
 * not set keep their stored values.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace ImpressionScribe.Licensing
{
    public sealed class LicenseManager
    {
        private readonly PaymentApiClient _apiClient;
        private readonly int _offlineGraceHours;
        private readonly string _licenseFilePath;
        private readonly string _machineId;

        public LicenseManager(PaymentApiClient apiClient, int offlineGraceHours = 24)
        {
            // The client is required, and this class never disposes it, so the caller owns its
            // lifetime.
            _apiClient = apiClient ?? throw new ArgumentNullException(nameof(apiClient));
            // Zero or negative values are replaced by 24, so passing 0 or -5 stores 24.
            _offlineGraceHours = offlineGraceHours > 0 ? offlineGraceHours : 24;
            // Computed once here; computing it also creates the folder, so later saves do not fail
            // on a missing directory.
            _licenseFilePath = GetLicenseFilePath();
            // Computed once per instance from the machine's current values, so every request from
            // this instance sends the same ID.
            _machineId = MachineIdentity.GetOrCreateMachineId();
        }

        public string MachineId => _machineId;

        /// <summary>
        /// Used by both the constructor and the static loader, so both always read and write the
        /// same license.json under three fixed subfolders.
        /// </summary>
        private static string GetLicenseFilePath()
        {
            string folder = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Sybemex",
                "Impression",
                "Scribe");

            if (!Directory.Exists(folder))
            {
                // CreateDirectory also creates any missing parent folders in the chain.
                Directory.CreateDirectory(folder);
            }

            return Path.Combine(folder, "license.json");
        }

        public LicenseCache LoadCache()
        {
            return LoadCachedLicense();
        }

        /// <summary>
        /// Static, so the cache can be read without an API client. A missing file, a blank file,
        /// JSON that is the literal null, and any read or parse exception all return null. Callers
        /// therefore cannot tell a corrupt file from no file; SetLicenseKey and
        /// SaveSuccessfulLicenseState start a new cache in that case and overwrite the file.
        /// </summary>
        public static LicenseCache LoadCachedLicense()
        {
            try
            {
                string filePath = GetLicenseFilePath();

                if (!File.Exists(filePath))
                {
                    return null;
                }

                string json = File.ReadAllText(filePath);
                if (string.IsNullOrWhiteSpace(json))
                {
                    return null;
                }

                return JsonConvert.DeserializeObject<LicenseCache>(json);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// File errors from the write are not caught here and reach the caller.
        /// </summary>
        public void SaveCache(LicenseCache cache)
        {
            if (cache == null)
            {
                throw new ArgumentNullException(nameof(cache));
            }

            string json = JsonConvert.SerializeObject(cache, Formatting.Indented);
            // Replaces the whole file, so the saved object must carry every field that should
            // survive.
            File.WriteAllText(_licenseFilePath, json);
        }

        /// <summary>
        /// Stores a new key without contacting the server and clears all verification state, while
        /// LicensedTo and Organization keep their old values. Because the token is cleared, the
        /// offline fallback fails for this key until an activation, transfer or successful startup
        /// check stores a new token.
        /// </summary>
        public void SetLicenseKey(string licenseKey)
        {
            if (string.IsNullOrWhiteSpace(licenseKey))
            {
                throw new ArgumentNullException(nameof(licenseKey));
            }

            LicenseCache cache = LoadCache() ?? new LicenseCache();

            // Same normalization as ActivateAsync and TransferAsync, so " abcd-12 " is stored as
            // "ABCD-12" and keys compare equal later.
            cache.LicenseKey = licenseKey.Trim().ToUpperInvariant();
            cache.LastVerifiedUtc = null;
            cache.ExpiresOnUtc = null;
            cache.LastStatus = "Unknown";
            cache.LicenseToken = null;
            cache.CanManageSubscription = false;
            cache.CancelAtPeriodEnd = false;
            cache.CancelAtUtc = null;

            SaveCache(cache);
        }

        /// <summary>
        /// Returns the server reply unchanged and writes the cache only when it reports Success. A
        /// non-success HTTP status makes the client throw PaymentServiceException, which is not
        /// caught here.
        /// </summary>
        public async Task<ActivateLicenseResponse> ActivateAsync(string licenseKey)
        {
            if (string.IsNullOrWhiteSpace(licenseKey))
            {
                throw new ArgumentNullException(nameof(licenseKey));
            }

            string normalizedKey = licenseKey.Trim().ToUpperInvariant();

            var request = new ActivateLicenseRequest
            {
                LicenseKey = normalizedKey,
                MachineId = _machineId
            };

            ActivateLicenseResponse response =
                await _apiClient.ActivateLicenseAsync(request).ConfigureAwait(false);

            if (response != null && response.Success)
            {
                SaveSuccessfulLicenseState(
                    normalizedKey,
                    response.ExpiresOn,
                    response.LicenseToken,
                    response.LicensedTo,
                    response.Organization,
                    response.CanManageSubscription,
                    response.CancelAtPeriodEnd,
                    response.CancelAt);
            }

            return response;
        }

        /// <summary>
        /// Same flow as ActivateAsync, with a required email that is trimmed before sending. A
        /// failed transfer leaves the cache untouched.
        /// </summary>
        public async Task<TransferLicenseResponse> TransferAsync(string licenseKey, string email)
        {
            if (string.IsNullOrWhiteSpace(licenseKey))
            {
                throw new ArgumentNullException(nameof(licenseKey));
            }

            if (string.IsNullOrWhiteSpace(email))
            {
                throw new ArgumentNullException(nameof(email));
            }

            string normalizedKey = licenseKey.Trim().ToUpperInvariant();

            var request = new TransferLicenseRequest
            {
                LicenseKey = normalizedKey,
                Email = email.Trim(),
                MachineId = _machineId
            };

            TransferLicenseResponse response =
                await _apiClient.TransferLicenseAsync(request).ConfigureAwait(false);

            if (response != null && response.Success)
            {
                SaveSuccessfulLicenseState(
                    normalizedKey,
                    response.ExpiresOn,
                    response.LicenseToken,
                    response.LicensedTo,
                    response.Organization,
                    response.CanManageSubscription,
                    response.CancelAtPeriodEnd,
                    response.CancelAt);
            }

            return response;
        }

        /// <summary>
        /// Returns whether the app may run plus the cache as it stands after the check. The
        /// result's Cache can be null when no license file exists.
        /// </summary>
        public async Task<LicenseCheckResult> CheckLicenseOnStartupAsync()
        {
            LicenseCache cache = LoadCache();

            // No network call is made without a stored key.
            if (cache == null || string.IsNullOrWhiteSpace(cache.LicenseKey))
            {
                return new LicenseCheckResult
                {
                    AllowedToRun = false,
                    Message = "No license found. Please activate your license.",
                    Cache = cache
                };
            }

            try
            {
                var request = new CheckLicenseRequest
                {
                    LicenseKey = cache.LicenseKey,
                    MachineId = _machineId
                };

                CheckLicenseResponse response =
                    await _apiClient.CheckLicenseAsync(request).ConfigureAwait(false);

                // A null reply denies the run without changing the cache.
                if (response == null)
                {
                    return new LicenseCheckResult
                    {
                        AllowedToRun = false,
                        Message = "Unable to verify license.",
                        Cache = cache
                    };
                }

                if (!response.Valid)
                {
                    // The token is cleared as well as the status, so a later offline fallback
                    // cannot succeed with a token the server has rejected.
                    cache.LastStatus = "Invalid";
                    cache.LicenseToken = null;
                    SaveCache(cache);

                    return new LicenseCheckResult
                    {
                        AllowedToRun = false,
                        Message = string.IsNullOrWhiteSpace(response.Message)
                            ? "License is not valid."
                            : response.Message,
                        Cache = cache
                    };
                }

                cache.LastStatus = "Valid";
                cache.LastVerifiedUtc = DateTime.UtcNow;
                // An expiry the parser cannot read is stored as null and does not block the run.
                cache.ExpiresOnUtc = ParseServerDateToUtc(response.ExpiresOn);
                cache.LicenseToken = response.LicenseToken;
                // Missing name fields in the reply keep the cached values instead of erasing them.
                cache.LicensedTo = response.LicensedTo ?? cache.LicensedTo;
                cache.Organization = response.Organization ?? cache.Organization;
                cache.CanManageSubscription = response.CanManageSubscription;
                cache.CancelAtPeriodEnd = response.CancelAtPeriodEnd;
                cache.CancelAtUtc = ParseServerDateToUtc(response.CancelAt);
                SaveCache(cache);

                return new LicenseCheckResult
                {
                    AllowedToRun = true,
                    Message = "License verified.",
                    Cache = cache
                };
            }
            catch
            {
                // Reached on any exception in the try block: network failures, the client's
                // timeout, a PaymentServiceException for a non-success status, or a failed save.
                // The run is allowed only if the cached token passes the offline check;
                // LastVerifiedUtc is not updated.
                string offlineValidationMessage;
                if (!LicenseTokenVerifier.TryValidateOffline(cache, _machineId, out offlineValidationMessage))
                {
                    return new LicenseCheckResult
                    {
                        AllowedToRun = false,
                        Message = offlineValidationMessage,
                        Cache = cache
                    };
                }

                cache.LastStatus = "OfflineGrace";
                // This save is outside the try, so a file error here reaches the caller.
                SaveCache(cache);

                return new LicenseCheckResult
                {
                    AllowedToRun = true,
                    Message = "Using signed offline license token.",
                    Cache = cache
                };
            }
        }

        /// <summary>
        /// Shared by ActivateAsync and TransferAsync so both store identical state. It reloads the
        /// cache from disk so LicensedTo and Organization survive when the server omits them.
        /// </summary>
        private void SaveSuccessfulLicenseState(
            string normalizedKey,
            string expiresOn,
            LicenseToken licenseToken,
            string licensedTo,
            string organization,
            bool canManageSubscription,
            bool cancelAtPeriodEnd,
            string cancelAt)
        {
            LicenseCache cache = LoadCache() ?? new LicenseCache();

            cache.LicenseKey = normalizedKey;
            cache.LastVerifiedUtc = DateTime.UtcNow;
            cache.ExpiresOnUtc = ParseServerDateToUtc(expiresOn);
            cache.LastStatus = "Valid";
            cache.LicenseToken = licenseToken;
            cache.LicensedTo = licensedTo ?? cache.LicensedTo;
            cache.Organization = organization ?? cache.Organization;
            cache.CanManageSubscription = canManageSubscription;
            cache.CancelAtPeriodEnd = cancelAtPeriodEnd;
            cache.CancelAtUtc = ParseServerDateToUtc(cancelAt);

            SaveCache(cache);
        }

        /// <summary>
        /// Uses the current culture. A value with no offset, such as "12:00", is kept as 12:00 UTC.
        /// A value ending in "+02:00" at 14:00 is parsed as local time and converted to 12:00 UTC.
        /// Blank or unparseable text gives null.
        /// </summary>
        private static DateTime? ParseServerDateToUtc(string expiresOn)
        {
            if (string.IsNullOrWhiteSpace(expiresOn))
            {
                return null;
            }

            DateTime parsed;
            if (DateTime.TryParse(expiresOn, out parsed))
            {
                if (parsed.Kind == DateTimeKind.Unspecified)
                {
                    return DateTime.SpecifyKind(parsed, DateTimeKind.Utc);
                }

                return parsed.ToUniversalTime();
            }

            return null;
        }
    }
}
