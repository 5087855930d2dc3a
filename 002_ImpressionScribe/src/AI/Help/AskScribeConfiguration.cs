/*
 * Reads a small JSON file beside the application that chooses either the bundled local runtime or
 * an Ollama server, and turns it into a connection session. Load rejects a missing, oversized,
 * wrong-version or unknown-field file, and wraps each expected failure in one
 * InvalidOperationException that names the path. ConnectAsync then builds one of two sessions: an
 * OllamaConnection with no lease, or a RuntimeModelConnection plus a lease taken from the shared
 * local runtime. The returned session holds that lease until it is disposed.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace ImpressionScribe.AI.Help
{
    /// <summary>
    /// The optional component supplies a small configuration that names either the bundled local
    /// runtime or an Ollama server.
    /// </summary>
    internal sealed class AskScribeConfiguration
    {
        internal static string FilePath => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AskScribe", "connection.json");

        /// <summary>
        /// This only checks that the file exists; Load can still reject its contents.
        /// </summary>
        internal static bool IsInstalled => File.Exists(FilePath);
        internal bool UsesOllama { get; private set; }
        internal Uri Endpoint { get; private set; }
        internal string Model { get; private set; }

        internal string DisplayLabel => UsesOllama
            ? "Ollama: " + Endpoint.Authority + " · " + Model + (Endpoint.IsLoopback ? " (this computer)" : "\nQuestions and supplied Scribe context are sent to this server.")
            : "Built-in AI (this computer)";

        internal static AskScribeConfiguration Load(string path = null)
        {
            path = path ?? FilePath;
            try
            {
                if (!File.Exists(path)) throw new InvalidDataException("The Ask Scribe component is not installed.");
                var information = new FileInfo(path);
                // The size cap is checked before the file is read, so an oversized file is never
                // loaded into memory.
                if (information.Length > 64 * 1024) throw new InvalidDataException("The configuration file is too large.");
                // MissingMemberHandling.Error turns any unknown property into a JsonException, and
                // MaxDepth limits nesting to 8 levels.
                var file = JsonConvert.DeserializeObject<ConfigFile>(File.ReadAllText(path), new JsonSerializerSettings { MissingMemberHandling = MissingMemberHandling.Error, MaxDepth = 8 });
                // A file whose whole content is the JSON literal null deserializes to null and is
                // rejected here along with any version other than 1.
                if (file == null || file.SchemaVersion != 1) throw new InvalidDataException("schemaVersion must be 1.");
                // For "bundled" any ollama section is ignored, and Endpoint and Model stay null.
                if (string.Equals(file.Provider, "bundled", StringComparison.OrdinalIgnoreCase))
                    return new AskScribeConfiguration();
                if (!string.Equals(file.Provider, "ollama", StringComparison.OrdinalIgnoreCase))
                    throw new InvalidDataException("provider must be 'bundled' or 'ollama'.");
                Uri endpoint;
                // A missing ollama section makes ServerUrl null, so TryCreate fails and the method
                // throws; the later file.Ollama.Model access is reached only when the section
                // exists.
                if (!Uri.TryCreate(file.Ollama?.ServerUrl, UriKind.Absolute, out endpoint)
                    || endpoint.Scheme != Uri.UriSchemeHttp && endpoint.Scheme != Uri.UriSchemeHttps
                    || !string.IsNullOrEmpty(endpoint.UserInfo) || !string.IsNullOrEmpty(endpoint.Query) || !string.IsNullOrEmpty(endpoint.Fragment))
                    throw new InvalidDataException("ollama.serverUrl must be an HTTP or HTTPS base URL without credentials, query or fragment.");
                if (string.IsNullOrWhiteSpace(file.Ollama.Model) || file.Ollama.Model.Length > 256)
                    throw new InvalidDataException("ollama.model must name a model already installed on that server.");
                return new AskScribeConfiguration
                {
                    UsesOllama = true,
                    Model = file.Ollama.Model.Trim(),
                    Endpoint = new Uri(endpoint.AbsoluteUri.TrimEnd('/') + "/")
                };
            }
            catch (Exception exception) when (exception is IOException || exception is InvalidDataException || exception is UnauthorizedAccessException || exception is JsonException || exception is ArgumentException)
            {
                // Only the listed exception types are wrapped; any other exception propagates
                // unchanged.
                throw new InvalidOperationException("Ask Scribe configuration error. Ask IT to check " + path + ". " + exception.Message, exception);
            }
        }

        internal async Task<AskScribeConnectionSession> ConnectAsync(Action<string> progress, CancellationToken token)
        {
            token.ThrowIfCancellationRequested();
            if (UsesOllama)
            {
                progress?.Invoke("Connecting to Ollama: " + Endpoint.Authority + "...");
                // No request reaches the server here; the first contact happens on the first
                // CompleteAsync.
                return new AskScribeConnectionSession(new OllamaConnection(Endpoint, Model), null);
            }
            var runtime = LocalAssistantRuntime.Instance;
            // The lease is acquired before the connection is built, so if AcquireAsync throws or
            // is cancelled, no session exists to dispose.
            var lease = await runtime.AcquireAsync(progress, token).ConfigureAwait(false);
            return new AskScribeConnectionSession(new RuntimeModelConnection(runtime, progress), lease);
        }

        /// <summary>
        /// Mirrors the JSON file; Json.NET matches property names case-insensitively, so
        /// "schemaVersion" fills SchemaVersion.
        /// </summary>
        private sealed class ConfigFile
        {
            public int SchemaVersion { get; set; }
            public string Provider { get; set; }
            public OllamaConfig Ollama { get; set; }
        }
        private sealed class OllamaConfig
        {
            public string ServerUrl { get; set; }
            public string Model { get; set; }
        }
    }

    internal sealed class AskScribeConnectionSession : IDisposable
    {
        private IDisposable _lease;
        internal ILocalModelConnection Connection { get; }
        internal AskScribeConnectionSession(ILocalModelConnection connection, IDisposable lease) { Connection = connection; _lease = lease; }
        /// <summary>
        /// Interlocked.Exchange hands the lease to only the first caller, so repeated or concurrent
        /// Dispose calls release it at most once.
        /// </summary>
        public void Dispose() { Interlocked.Exchange(ref _lease, null)?.Dispose(); }
    }
}
