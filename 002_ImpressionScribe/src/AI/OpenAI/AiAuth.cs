using System;
using System.ClientModel;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using OpenAI;
using OpenAI.Models;

namespace ImpressionScribe.AI.OpenAI
{
    public static class AiAuth
    {
        /// <summary>
        /// Both the user-scope environment variable name read as a fallback and the one removed.
        /// </summary>
        public const string OPENAI_KEY = "OPENAI_API_KEY";

        /// <summary>Fixed secondary entropy for <see cref="ProtectedData"/>.</summary>
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("Impression Scribe / OpenAI API key");

        /// <summary>
        /// Per-user local app data, so each Windows account keeps its own encrypted key file.
        /// </summary>
        private static string KeyFilePath => Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Sybemex", "Impression", "Scribe", "openai.key");

        /// <summary>Builds a session for the writer's configured key, or explains what is missing.</summary>
        public static bool TryCreate(out IAiSession session, out string failure)
        {
            session = null;
            failure = null;

            var key = GetApiKey();
            if (string.IsNullOrWhiteSpace(key))
            {
                failure = "To use the assistant, add your OpenAI API key: select AI setup in the assistant's header.";
                return false;
            }

            try
            {
                var client = new OpenAIClient(new ApiKeyCredential(key), CreateClientOptions());
                // The trimmed key is also passed to the session, which hands it to the image
                // service.
                session = new OpenAiSession(client, "gpt-5", key);
                return true;
            }
            catch (Exception ex)
            {
                failure = "Could not connect to OpenAI: " + ex.Message;
                return false;
            }
        }

        /// <summary>
        /// How long the service is given to answer before a call fails: 600 seconds, i.e. ten minutes.
        /// </summary>
        private static OpenAIClientOptions CreateClientOptions()
        {
            // The long timeout is for assistant calls; CheckKeyAsync uses its own 30-second client
            // instead.
            return new OpenAIClientOptions
            {
                NetworkTimeout = TimeSpan.FromSeconds(600),
                Endpoint = SettingEndpoint
            };
        }

        /// <summary>The OpenAIEndpoint setting; null, the library's own address, while it is empty.</summary>
        private static Uri SettingEndpoint => string.IsNullOrWhiteSpace(Properties.Settings.Default.OpenAIEndpoint) ? null : new Uri(Properties.Settings.Default.OpenAIEndpoint);

        /// <summary>
        /// The writer's configured key: the one saved in Scribe first, else the user-scope environment
        /// variable. Reading never moves anything; the environment variable stays put.
        /// </summary>
        public static string GetApiKey()
        {
            var saved = ReadSavedKey();
            // A saved key wins over the environment variable, even when the two differ.
            if (!string.IsNullOrWhiteSpace(saved)) return saved;

            var environment = Environment.GetEnvironmentVariable(OPENAI_KEY, EnvironmentVariableTarget.User);
            // Trimmed the same way as saved keys, so whitespace around the environment value
            // cannot reach the credential.
            if (!string.IsNullOrWhiteSpace(environment)) return environment.Trim();

            return null;
        }

        /// <summary>
        /// Stores the key where only the current Windows account can read it. Saving an empty
        /// key removes what is stored.
        /// </summary>
        public static void SaveApiKey(string key)
        {
            // Null and whitespace-only input both count as empty and delete the file.
            key = key?.Trim() ?? string.Empty;

            var path = KeyFilePath;

            if (key.Length == 0)
            {
                // Deleting makes GetApiKey fall back to the environment variable, if one is set.
                if (File.Exists(path)) File.Delete(path);
                return;
            }

            // CurrentUser scope plus the fixed entropy: only this Windows account, with these same
            // entropy bytes, can decrypt the file.
            var encrypted = ProtectedData.Protect(Encoding.UTF8.GetBytes(key), Entropy, DataProtectionScope.CurrentUser);
            // Creates the Sybemex\Impression\Scribe folders on first save; this does nothing if
            // they already exist.
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllBytes(path, encrypted);
        }

        private static string ReadSavedKey()
        {
            try
            {
                var path = KeyFilePath;
                if (!File.Exists(path)) return null;

                // Decryption must use the same entropy and scope as SaveApiKey, or it throws
                // CryptographicException.
                var plain = ProtectedData.Unprotect(File.ReadAllBytes(path), Entropy, DataProtectionScope.CurrentUser);
                return Encoding.UTF8.GetString(plain).Trim();
            }
            catch (CryptographicException) { return null; }   // decryptable only by the saving Windows account
            catch (IOException)           { return null; }
        }

        /// <summary>True when a key is set in the user-scope environment variable.</summary>
        public static bool HasEnvironmentKey
        {
            get { return !string.IsNullOrWhiteSpace(Environment.GetEnvironmentVariable(OPENAI_KEY, EnvironmentVariableTarget.User)); }
        }

        /// <summary>
        /// Removes the user-scope OPENAI_API_KEY environment variable, so Scribe keeps what is
        /// saved in its own settings. Runs off the main thread: the broadcast in SetEnvironmentVariable
        /// waits for other windows to acknowledge it, and stalled ones would otherwise freeze Scribe.
        /// </summary>
        public static Task RemoveEnvironmentKeyAsync()
        {
            // Setting the value to null deletes the variable; the call runs on a pool thread so
            // the caller can await it.
            return Task.Run(() => Environment.SetEnvironmentVariable(OPENAI_KEY, null, EnvironmentVariableTarget.User));
        }

        public sealed class KeyCheckResult
        {
            public bool Succeeded { get; set; }

            /// <summary>
            /// True when OpenAI could not be reached, so the result says nothing about whether the
            /// key is valid and the writer should be allowed to decide for themselves.
            /// </summary>
            public bool CouldNotReach { get; set; }

            public string Message { get; set; }
        }

        /// <summary>
        /// Asks OpenAI whether a key is accepted, without touching whatever is stored or exported.
        /// A cancelled check is reported through <see cref="Task"/>, not through the result.
        /// </summary>
        public static async Task<KeyCheckResult> CheckKeyAsync(string key, CancellationToken cancellationToken)
        {
            key = key?.Trim() ?? string.Empty;
            // Succeeded and CouldNotReach both stay false, so Save treats an empty key as
            // rejected, with no save-anyway prompt.
            if (key.Length == 0) return new KeyCheckResult {Message = "Enter your OpenAI API key."};

            try
            {
                var options = new OpenAIClientOptions
                {
                    // Fail (and say so) rather than leave the window wondering.
                    NetworkTimeout = TimeSpan.FromSeconds(30),
                    Endpoint = SettingEndpoint
                };

                var client = new OpenAIClient(new ApiKeyCredential(key), options);
                // Listing models is the probe: it needs a valid key and changes nothing in the
                // account.
                var models = await client.GetOpenAIModelClient().GetModelsAsync(cancellationToken).ConfigureAwait(false);
                // The count is only for the message; a successful call with no models still counts
                // as connected.
                var count = models.Value?.Count() ?? 0;

                return new KeyCheckResult
                {
                    Succeeded = true,
                    Message = count > 0 ? $"Connected. This key can use {count} models." : "Connected."
                };
            }
            catch (ClientResultException ex) when (ex.Status == 401)
            {
                return new KeyCheckResult {Message = "OpenAI did not accept this key. Check that it was copied completely."};
            }
            catch (ClientResultException ex) when (ex.Status == 403)
            {
                return new KeyCheckResult {Message = "This key is not allowed to use the OpenAI API (check its permissions or project)."};
            }
            catch (ClientResultException ex) when (ex.Status == 429)
            {
                return new KeyCheckResult {Message = "OpenAI says the account is over its rate limit or out of credit."};
            }
            catch (ClientResultException ex) when (ex.Status == 0 || ex.Status >= 500)
            {
                return new KeyCheckResult {CouldNotReach = true, Message = "OpenAI could not be reached right now. Try again in a moment."};
            }
            catch (ClientResultException ex)
            {
                return new KeyCheckResult {Message = $"OpenAI returned an error ({ex.Status}): {ex.Message}"};
            }
            catch (HttpRequestException)
            {
                return new KeyCheckResult {CouldNotReach = true, Message = "Could not reach OpenAI. Check the network connection."};
            }
            catch (OperationCanceledException) when (!cancellationToken.IsCancellationRequested)
            {
                return new KeyCheckResult {CouldNotReach = true, Message = "OpenAI did not answer in time. Check the network connection."};
            }
        }
    }
}
