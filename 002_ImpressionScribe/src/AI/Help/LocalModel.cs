/*
 * Connects Ask Scribe to a llama.cpp server. LlamaCppConnection posts a chat request to the
 * server's OpenAI-compatible endpoint and turns the first choice into a LocalModelReply, mapping
 * network and parse failures to its own exceptions. LocalAssistantRuntime starts the bundled
 * server process when a lease is requested and none is running. It counts leases under a semaphore
 * and kills the process when the count returns to zero. RuntimeModelConnection points a
 * LlamaCppConnection at the runtime's endpoint and reports progress before each request.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.Help
{
    /// <summary>A chat model Ask Scribe talks to: the bundled runtime or an Ollama server.</summary>
    internal interface ILocalModelConnection
    {
        /// <summary>
        /// Sends the conversation and returns the assistant message ({ role, content }). A schema, when given,
        /// constrains the content to JSON of that shape.
        /// </summary>
        Task<LocalModelReply> CompleteAsync(JArray messages, JObject schema, int maximumTokens, double temperature, CancellationToken token);
    }

    /// <summary>
    /// Message is the "message" object of the first choice in the server's reply.
    /// </summary>
    internal sealed class LocalModelReply
    {
        public JObject Message { get; set; }
        /// <summary>The token limit cut the answer short.</summary>
        public bool Truncated { get; set; }
    }

    /// <summary>
    /// Calls a llama.cpp server's OpenAI-compatible chat endpoint (the bundled runtime serves one model, so the
    /// model name is only a label).
    /// </summary>
    internal sealed class LlamaCppConnection : ILocalModelConnection
    {
        internal static readonly Uri DefaultEndpoint = new Uri("http://127.0.0.1:8080/");
        /// <summary>
        /// One client is shared by every connection: redirects are not followed, and each request
        /// may take up to five minutes.
        /// </summary>
        private static readonly HttpClient Client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }) { Timeout = TimeSpan.FromMinutes(5) };
        private readonly Uri _endpoint;
        private readonly string _model;

        internal LlamaCppConnection(string model, Uri endpoint)
        {
            // A blank model name falls back to ScribeHelpService.Model.
            _model = string.IsNullOrWhiteSpace(model) ? ScribeHelpService.Model : model;
            _endpoint = new Uri((endpoint ?? DefaultEndpoint).AbsoluteUri.TrimEnd('/') + "/");
        }

        public async Task<LocalModelReply> CompleteAsync(JArray messages, JObject schema, int maximumTokens, double temperature, CancellationToken token)
        {
            token.ThrowIfCancellationRequested();
            var request = new JObject { ["model"] = _model, ["messages"] = messages, ["max_tokens"] = maximumTokens, ["temperature"] = temperature, ["stream"] = false };
            // A copy of the schema is embedded, so the caller's object is left as it was.
            if (schema != null) request["response_format"] = new JObject { ["type"] = "json_schema", ["json_schema"] = new JObject { ["name"] = "answer", ["strict"] = true, ["schema"] = schema.DeepClone() } };
            try
            {
                using (var body = new StringContent(request.ToString(Formatting.None), Encoding.UTF8, "application/json"))
                using (var response = await Client.PostAsync(new Uri(_endpoint, "v1/chat/completions"), body, token).ConfigureAwait(false))
                {
                    var text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    // Cancellation is checked again after reading, because ReadAsStringAsync takes
                    // no token.
                    token.ThrowIfCancellationRequested();
                    if (!response.IsSuccessStatusCode) throw new InvalidOperationException("The built-in AI could not answer (HTTP " + (int)response.StatusCode + ").");
                    // A missing "choices" or "message" yields null through the null-conditional
                    // operators and ends in the empty-answer exception.
                    var choice = JObject.Parse(text)["choices"]?[0];
                    var message = choice?["message"] as JObject;
                    if (string.IsNullOrWhiteSpace((string)message?["content"])) throw new InvalidDataException("The built-in AI returned an empty answer.");
                    // A finish_reason of "length" means the token limit stopped the answer.
                    return new LocalModelReply { Message = message, Truncated = (string)choice["finish_reason"] == "length" };
                }
            }
            catch (HttpRequestException exception)
            {
                // Network failures become an InvalidOperationException naming host and port, and
                // malformed JSON becomes an InvalidDataException.
                throw new InvalidOperationException("Cannot reach the built-in AI at " + _endpoint.Authority + ".", exception);
            }
            catch (JsonException exception)
            {
                throw new InvalidDataException("The built-in AI returned an invalid response.", exception);
            }
        }
    }

    /// <summary>
    /// The bundled runtime: a llama.cpp server (AskScribe/runtime/llama-server beside the program, with the model
    /// file AskScribe/model.gguf), started on first use and stopped when the last lease is released.
    /// </summary>
    internal sealed class LocalAssistantRuntime : IDisposable
    {
        internal static LocalAssistantRuntime Instance { get; } = new LocalAssistantRuntime();
        /// <summary>
        /// Serialises starting the process and changing the lease count.
        /// </summary>
        private readonly SemaphoreSlim _gate = new SemaphoreSlim(1, 1);
        private Process _process;
        private int _leases;

        internal Uri Endpoint { get; } = LlamaCppConnection.DefaultEndpoint;

        private static string Folder => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AskScribe");

        /// <summary>
        /// Starts the server when none is running, then counts one more lease; disposing the
        /// returned Lease gives it back.
        /// </summary>
        internal async Task<IDisposable> AcquireAsync(Action<string> progress, CancellationToken token)
        {
            await _gate.WaitAsync(token).ConfigureAwait(false);
            try
            {
                if (_process == null || _process.HasExited)
                {
                    var server = Path.Combine(Folder, "runtime", OperatingSystem.IsWindows() ? "llama-server.exe" : "llama-server");
                    var model = Path.Combine(Folder, "model.gguf");
                    // Missing files throw before any process starts, so the count is not raised.
                    if (!File.Exists(server) || !File.Exists(model)) throw new InvalidOperationException("The built-in AI is not installed. Ask IT to install the Ask Scribe component.");
                    progress?.Invoke("Starting the built-in AI...");
                    // The host and port come from Endpoint, so the server listens where the
                    // connections send.
                    _process = Process.Start(new ProcessStartInfo(server) { ArgumentList = { "-m", model, "--host", Endpoint.Host, "--port", Endpoint.Port.ToString() }, UseShellExecute = false, CreateNoWindow = true });
                    await WaitUntilReadyAsync(token).ConfigureAwait(false);
                }
                _leases++;
                return new Lease(this);
            }
            finally { _gate.Release(); }
        }

        private async Task WaitUntilReadyAsync(CancellationToken token)
        {
            using (var client = new HttpClient { Timeout = TimeSpan.FromSeconds(2) })
            {
                // 120 probes with 500 ms between them, each probe allowed 2 s, give a wait of
                // roughly 60 to 300 s.
                for (int attempt = 0; attempt < 120; attempt++)
                {
                    if (_process.HasExited) throw new InvalidOperationException("The built-in AI stopped while starting.");
                    // Refused connections and probe timeouts are retried, while a timeout caused
                    // by the caller's token is let through.
                    try { if ((await client.GetAsync(new Uri(Endpoint, "health"), token).ConfigureAwait(false)).IsSuccessStatusCode) return; }
                    catch (HttpRequestException) { }
                    catch (TaskCanceledException) when (!token.IsCancellationRequested) { }
                    await Task.Delay(500, token).ConfigureAwait(false);
                }
            }
            throw new InvalidOperationException("The built-in AI did not start in time.");
        }

        /// <summary>
        /// Blocks synchronously on the gate and stops the server when the count falls to zero.
        /// </summary>
        private void Release()
        {
            _gate.Wait();
            try { if (--_leases == 0) Stop(); }
            finally { _gate.Release(); }
        }

        private void Stop()
        {
            // Kill throws InvalidOperationException when the process exits after the HasExited
            // check, and that is ignored.
            try { if (_process != null && !_process.HasExited) _process.Kill(); } catch (InvalidOperationException) { }
            _process?.Dispose();
            _process = null;
        }

        /// <summary>Stops the runtime when the program closes, whatever leases are left.</summary>
        public void Dispose() => Stop();

        private sealed class Lease : IDisposable
        {
            private LocalAssistantRuntime _owner;
            internal Lease(LocalAssistantRuntime owner) { _owner = owner; }
            /// <summary>
            /// The exchange makes Dispose count down at most once, since a second call finds the
            /// owner null.
            /// </summary>
            public void Dispose() => Interlocked.Exchange(ref _owner, null)?.Release();
        }
    }

    /// <summary>The bundled runtime's model, reached through its llama.cpp endpoint.</summary>
    internal sealed class RuntimeModelConnection : ILocalModelConnection
    {
        private readonly LlamaCppConnection _connection;
        private readonly Action<string> _progress;

        internal RuntimeModelConnection(LocalAssistantRuntime runtime, Action<string> progress)
        {
            // A null model name gives ScribeHelpService.Model, used only as a label.
            _connection = new LlamaCppConnection(null, runtime.Endpoint);
            _progress = progress;
        }

        public Task<LocalModelReply> CompleteAsync(JArray messages, JObject schema, int maximumTokens, double temperature, CancellationToken token)
        {
            // The progress message is reported before every request, not once per runtime.
            _progress?.Invoke("The built-in AI is thinking...");
            return _connection.CompleteAsync(messages, schema, maximumTokens, temperature, token);
        }
    }
}
