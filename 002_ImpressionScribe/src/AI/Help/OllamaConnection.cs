/*
 * Sends one non-streaming chat request to an Ollama server's api/chat endpoint and turns the reply
 * into a LocalModelReply. The constructor validates the base URL and normalizes its trailing
 * slash. CompleteAsync builds the request body and, when given a schema, constrains the output
 * through "format". It maps transport, timeout, HTTP-status and parse failures to
 * InvalidOperationException or InvalidDataException with messages meant for the user. Unless a
 * client is injected, every instance shares one static HttpClient that has redirects disabled and
 * a five-minute timeout.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.Help
{
    /// <summary>
    /// Calls the configured Ollama server's native chat endpoint. The configuration file,
    /// not the user, chooses the endpoint and never supplies credentials.
    /// </summary>
    internal sealed class OllamaConnection : ILocalModelConnection
    {
        /// <summary>
        /// With AllowAutoRedirect off, a 3xx response is not followed; it reaches the status check
        /// and becomes an HTTP error.
        /// </summary>
        private static readonly HttpClient Client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false }) { Timeout = TimeSpan.FromMinutes(5) };
        private readonly HttpClient _client;
        private readonly Uri _endpoint;
        private readonly string _model;

        internal OllamaConnection(Uri endpoint, string model, HttpClient client = null)
        {
            if (endpoint == null || !endpoint.IsAbsoluteUri || endpoint.Scheme != Uri.UriSchemeHttp && endpoint.Scheme != Uri.UriSchemeHttps)
                throw new ArgumentException("Ollama requires an HTTP or HTTPS base URL.");
            if (string.IsNullOrWhiteSpace(model)) throw new ArgumentException("An Ollama model must be configured.");
            _endpoint = new Uri(endpoint.AbsoluteUri.TrimEnd('/') + "/");
            _model = model;
            _client = client ?? Client;
        }

        public async Task<LocalModelReply> CompleteAsync(JArray messages, JObject schema, int maximumTokens, double temperature, CancellationToken token)
        {
            token.ThrowIfCancellationRequested();
            // Thinking is off and the context window is fixed at 8192; num_predict caps the reply
            // length that the caller passes as maximumTokens.
            var request = new JObject
            {
                ["model"] = _model,
                ["messages"] = messages,
                ["stream"] = false,
                ["think"] = false,
                ["options"] = new JObject { ["num_predict"] = maximumTokens, ["temperature"] = temperature, ["num_ctx"] = 8192 }
            };
            // Without a schema no "format" key is sent, and the model may reply in free text.
            if (schema != null) request["format"] = schema.DeepClone();
            try
            {
                using (var body = new StringContent(request.ToString(Formatting.None), Encoding.UTF8, "application/json"))
                using (var response = await _client.PostAsync(new Uri(_endpoint, "api/chat"), body, token).ConfigureAwait(false))
                {
                    var text = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                    // ReadAsStringAsync takes no token here, so cancellation is checked again once
                    // the body has been read.
                    token.ThrowIfCancellationRequested();
                    if (!response.IsSuccessStatusCode)
                        throw new InvalidOperationException("Ollama at " + _endpoint.Authority + " could not answer (HTTP " + (int)response.StatusCode + "). Ask IT to check the server, model '" + _model + "', and support for structured responses. Scribe has not switched providers.");
                    // Non-JSON text throws a JsonException from Parse, which the last catch maps
                    // to InvalidDataException.
                    var decoded = JObject.Parse(text);
                    var message = decoded["message"] as JObject;
                    // A reported error takes precedence over the done and content checks.
                    if (!string.IsNullOrEmpty((string)decoded["error"]))
                        throw new InvalidDataException("Ollama reported an inference error for model '" + _model + "'. Ask IT to check the server.");
                    // "done" must be present and true, and the message must have non-blank
                    // content; a missing "done" counts as false.
                    if (!((bool?)decoded["done"] ?? false) || string.IsNullOrWhiteSpace((string)message?["content"]))
                        throw new InvalidDataException("Ollama returned an incomplete or empty answer. Ask IT to check model '" + _model + "'.");
                    // A done_reason of "length" means the token cap cut the reply short, which
                    // lets callers discard partial JSON.
                    return new LocalModelReply { Message = message, Truncated = (string)decoded["done_reason"] == "length" };
                }
            }
            catch (HttpRequestException exception)
            {
                throw new InvalidOperationException("Cannot reach the configured Ollama server at " + _endpoint.Authority + ". Ask IT to check the connection. Scribe does not start or manage this server.", exception);
            }
            catch (OperationCanceledException exception) when (!token.IsCancellationRequested)
            {
                throw new InvalidOperationException("The configured Ollama server timed out. Try a shorter question, or ask IT to check the server.", exception);
            }
            catch (JsonException exception)
            {
                throw new InvalidDataException("The configured Ollama server returned an invalid response. Ask IT to check the server URL and model.", exception);
            }
        }
    }
}
