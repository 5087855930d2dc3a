/*
 * Runs LicenseManager against a local LicenseStandIn server through PaymentApiClient, covering
 * startup checks, activation, key changes and the cache file. The constructor points XDG_DATA_HOME
 * at a new temporary folder, so each test reads and writes its own cache. Dispose stops the
 * server, restores the variable and removes the folder. Because the variable is process-wide, this
 * class belongs to a collection with parallel runs turned off. Token builds a cached token for a
 * key with a chosen expiry.
 */
using System;
using System.IO;
using System.Threading.Tasks;
using ImpressionScribe.Licensing;
using LicenseServer;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>
    /// The collection is named after LicensingTests, and the test class below joins it through its
    /// Collection attribute, so none of its tests overlap.
    /// </summary>
    [CollectionDefinition(nameof(LicensingTests), DisableParallelization = true)]
    public sealed class LicensingTestsCollection
    {
    }

    /// <summary>
    /// The licence gate's code against the stand-in server, which refuses every licence. Each test keeps
    /// the licence cache in a folder of its own (XDG_DATA_HOME is where LocalApplicationData lies on Linux);
    /// as that is process-wide, these tests run alone.
    /// </summary>
    [Collection(nameof(LicensingTests))]
    public sealed class LicensingTests : IDisposable
    {
        private readonly string _dataHome = Path.Combine(Path.GetTempPath(), "scribe-licence-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The earlier value is kept so Dispose can restore it; if it was unset, it is restored as
        /// null, which removes the variable again.
        /// </summary>
        private readonly string _oldDataHome = Environment.GetEnvironmentVariable("XDG_DATA_HOME");
        private readonly LicenseStandIn _server = new LicenseStandIn();

        public LicensingTests()
        {
            Directory.CreateDirectory(_dataHome);
            // Set before any test body runs, so every cache read and write in the tests below
            // lands in this test's folder.
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", _dataHome);
        }

        public void Dispose()
        {
            _server.Dispose();
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", _oldDataHome);
            Directory.Delete(_dataHome, true);
        }

        /// <summary>
        /// The payload is dated two days back with the expiry passed in, and it carries a fixed
        /// 256-byte base64 signature.
        /// </summary>
        private static LicenseToken Token(string key, string validUntilUtc) => new LicenseToken
        {
            Payload = new LicenseTokenPayload
            {
                Version = 1,
                LicenseKey = key,
                MachineHash = "00",
                IssuedAtUtc = DateTime.UtcNow.AddDays(-2).ToString("o"),
                ValidUntilUtc = validUntilUtc
            },
            Signature = Convert.ToBase64String(new byte[256])
        };

        [Fact]
        public async Task StartupCheck_WithoutCachedKey_IsDenied()
        {
            using (var client = new PaymentApiClient(_server.ApiBaseUrl))
            {
                // No cache has been saved in this new folder, so the startup check has no key to
                // send.
                LicenseCheckResult result = await new LicenseManager(client).CheckLicenseOnStartupAsync();

                Assert.False(result.AllowedToRun);
                Assert.Null(result.Cache);
            }
        }

        [Fact]
        public async Task StartupCheck_RefusedByServer_IsDeniedAndDropsCachedToken()
        {
            using (var client = new PaymentApiClient(_server.ApiBaseUrl))
            {
                var manager = new LicenseManager(client);
                // The cache claims a valid status and an unexpired token, so only the server's
                // refusal can deny the run.
                manager.SaveCache(new LicenseCache { LicenseKey = "ABCD-1234", LastStatus = "Valid", LicenseToken = Token("ABCD-1234", DateTime.UtcNow.AddDays(5).ToString("o")) });

                LicenseCheckResult result = await manager.CheckLicenseOnStartupAsync();

                Assert.False(result.AllowedToRun);
                Assert.Equal("License not found", result.Message);
                LicenseCache saved = manager.LoadCache();
                // After the refusal the cache is saved again with status Invalid and no token, so
                // a later offline start has nothing to fall back on.
                Assert.Equal("Invalid", saved.LastStatus);
                Assert.Null(saved.LicenseToken);
            }
        }

        [Fact]
        public async Task StartupCheck_ServerUnreachable_RefusesAnUnsignedOfflineToken()
        {
            // The port is read before the server is disposed, so the client aims at an address
            // where nothing listens and the request fails.
            int port = _server.Port;
            _server.Dispose();
            using (var client = new PaymentApiClient($"http://127.0.0.1:{port}/api"))
            {
                var manager = new LicenseManager(client);
                // With the server unreachable, the manager turns to the cached token, whose
                // signature fails verification and produces the message checked below.
                manager.SaveCache(new LicenseCache { LicenseKey = "ABCD-1234", LicenseToken = Token("ABCD-1234", DateTime.UtcNow.AddDays(5).ToString("o")) });

                LicenseCheckResult result = await manager.CheckLicenseOnStartupAsync();

                Assert.False(result.AllowedToRun);
                Assert.Equal("Offline license token signature is invalid.", result.Message);
            }
        }

        [Fact]
        public async Task Activate_RefusedByServer_ThrowsTheUserMessageAndKeepsNoKey()
        {
            using (var client = new PaymentApiClient(_server.ApiBaseUrl))
            {
                var manager = new LicenseManager(client);

                // The key is passed in lower case with spaces around it; the refusal surfaces as
                // an InvalidOperationException, or a subtype of it, carrying the user-facing text.
                var error = await Assert.ThrowsAnyAsync<InvalidOperationException>(() => manager.ActivateAsync(" abcd-1234 "));

                Assert.StartsWith("We couldn't find that license.", error.Message);
                // A refused activation leaves no cache file, so LoadCache returns null.
                Assert.Null(manager.LoadCache());
            }
        }

        [Fact]
        public void SetLicenseKey_NormalisesTheKeyAndClearsServerState()
        {
            using (var client = new PaymentApiClient(_server.ApiBaseUrl))
            {
                var manager = new LicenseManager(client);
                manager.SaveCache(new LicenseCache { LicenseKey = "OLD", LicensedTo = "Ann", LastStatus = "Valid", LicenseToken = Token("OLD", "2030-01-01T00:00:00Z") });

                // The key is trimmed and upper-cased, the status resets to Unknown and the token
                // is dropped, while LicensedTo keeps its earlier value.
                manager.SetLicenseKey("  new-key ");

                LicenseCache cache = manager.LoadCache();
                Assert.Equal("NEW-KEY", cache.LicenseKey);
                Assert.Equal("Unknown", cache.LastStatus);
                Assert.Null(cache.LicenseToken);
                Assert.Equal("Ann", cache.LicensedTo);
            }
        }

        [Fact]
        public void LicenseCache_RoundTripsThroughTheFile()
        {
            using (var client = new PaymentApiClient(_server.ApiBaseUrl))
            {
                var manager = new LicenseManager(client);
                var expires = new DateTime(2030, 5, 6, 7, 8, 9, DateTimeKind.Utc);
                manager.SaveCache(new LicenseCache { LicenseKey = "K-1", ExpiresOnUtc = expires, Organization = "Org", CancelAtPeriodEnd = true, LicenseToken = Token("K-1", "2030-01-01T00:00:00Z") });

                // LoadCachedLicense is static yet reads the file that SaveCache wrote through the
                // instance.
                LicenseCache loaded = LicenseManager.LoadCachedLicense();

                Assert.Equal("K-1", loaded.LicenseKey);
                // The loaded date is converted with ToUniversalTime before comparing, so the check
                // holds whatever DateTimeKind the stored value comes back with.
                Assert.Equal(expires, loaded.ExpiresOnUtc.Value.ToUniversalTime());
                Assert.Equal("Org", loaded.Organization);
                Assert.True(loaded.CancelAtPeriodEnd);
                Assert.Equal("2030-01-01T00:00:00Z", loaded.LicenseToken.Payload.ValidUntilUtc);
            }
        }
    }
}
