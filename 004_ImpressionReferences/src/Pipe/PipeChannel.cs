/*
 * Runs a two-way request/response protocol over one stream. Each message is a UTF-8 JSON envelope
 * framed by a four-byte little-endian length and capped at 64 MiB. Outgoing requests get a numeric
 * id and a pending completion, which the background read loop fulfils when a response with that id
 * arrives; incoming requests are answered on the thread pool by handlers registered through Handle
 * before Start launches the loop. End of stream, a bad frame, a failed or cancelled write, or
 * Dispose runs Close once. Close cancels handlers and reads, fails every pending request, disposes
 * the stream and raises Closed.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace Impression.References.Pipe
{
    /// <summary>
    /// A four-byte-length-prefixed, UTF-8 JSON (DataContract) envelope protocol:
    /// one stream, a request/response pair carrying the same id, independent requests
    /// multiplexed, and responses matched to requests by id.
    /// </summary>
    public sealed class PipeChannel : IDisposable
    {
        private readonly Stream _stream;
        /// <summary>
        /// A single-permit gate, so only one frame is written at a time.
        /// </summary>
        private readonly SemaphoreSlim _writeGate = new SemaphoreSlim(1, 1);
        /// <summary>
        /// Holds requests awaiting a response, keyed by envelope id. An entry is added before its
        /// request is sent and removed when the request ends, whatever the outcome.
        /// </summary>
        private readonly ConcurrentDictionary<string, TaskCompletionSource<PipeEnvelope>> _pending =
            new ConcurrentDictionary<string, TaskCompletionSource<PipeEnvelope>>();
        /// <summary>
        /// Maps method names to handlers, compared ordinally. It is locked because Handle and
        /// AnswerAsync can run on different threads.
        /// </summary>
        private readonly Dictionary<string, Func<string, CancellationToken, Task<string>>> _handlers =
            new Dictionary<string, Func<string, CancellationToken, Task<string>>>(StringComparer.Ordinal);
        /// <summary>
        /// Cancelled by Close. Its token goes to handlers and to every stream read, so closing also
        /// ends a blocked read.
        /// </summary>
        private readonly CancellationTokenSource _closing = new CancellationTokenSource();
        /// <summary>
        /// 0 while open and 1 once closed; it is set only through Interlocked.Exchange in Close.
        /// </summary>
        private int _closed;
        private long _nextId;

        public PipeChannel(Stream stream)
        {
            _stream = stream ?? throw new ArgumentNullException("stream");
        }

        /// <summary>Raised once, when the stream ends or the channel is closed.</summary>
        public event EventHandler Closed;

        public bool IsOpen => _closed == 0;

        /// <summary>Serves a method the peer invokes: request JSON in, response JSON out.</summary>
        public void Handle<TRequest, TResponse>(string method, Func<TRequest, CancellationToken, Task<TResponse>> handler)
        {
            if (handler == null) throw new ArgumentNullException("handler");
            lock (_handlers)
            {
                // Registering the same method again replaces the earlier handler. The wrapper
                // deserializes the payload and serializes the result, so a null result is sent
                // with no payload.
                _handlers[method] = async (payload, token) =>
                    Json.Write(await handler(Json.Read<TRequest>(payload), token).ConfigureAwait(false));
            }
        }

        /// <summary>Starts the read loop. Call once, after handlers are registered.</summary>
        public void Start()
        {
            Task.Run(ReadLoopAsync);
        }

        public async Task<TResponse> RequestAsync<TRequest, TResponse>(string method, TRequest request, CancellationToken token)
        {
            if (!IsOpen) throw new ReferencePipeException("The connection to the Reference Library is closed.");

            // Ids run 1, 2, 3… as invariant-culture strings and are unique for the channel's
            // lifetime.
            string id = Interlocked.Increment(ref _nextId).ToString(CultureInfo.InvariantCulture);
            // Asynchronous continuations keep the caller's code from running inline on the read
            // loop when it completes this source, which would stall the reading of later frames.
            var completion = new TaskCompletionSource<PipeEnvelope>(TaskCreationOptions.RunContinuationsAsynchronously);
            // The entry is registered before sending, so a response that arrives immediately still
            // finds it.
            _pending[id] = completion;
            try
            {
                var envelope = new PipeEnvelope
                {
                    Id = id,
                    Kind = "request",
                    Method = method,
                    Payload = Json.Write(request)
                };
                await SendAsync(envelope, token).ConfigureAwait(false);

                // Cancellation only stops the wait. The request has already been sent, and a late
                // response is dropped because its id is removed in the finally block.
                using (token.Register(() => completion.TrySetCanceled()))
                {
                    var response = await completion.Task.ConfigureAwait(false);
                    if (response.Error != null) throw new ReferencePipeException(response.Error);
                    return Json.Read<TResponse>(response.Payload);
                }
            }
            finally
            {
                TaskCompletionSource<PipeEnvelope> ignored;
                _pending.TryRemove(id, out ignored);
            }
        }

        private async Task SendAsync(PipeEnvelope envelope, CancellationToken token)
        {
            byte[] body = Encoding.UTF8.GetBytes(Json.Write(envelope));
            // The same 64 MiB limit is enforced when reading. The size in the message uses integer
            // division, so a 70.5 MiB body reports 70 MB.
            if (body.Length > 64 * 1024 * 1024)
            {
                throw new ReferencePipeException("The message is too large (" + (body.Length / (1024 * 1024)) + " MB).");
            }
            byte[] frame = new byte[4 + body.Length];
            // The length is written little-endian: a 300-byte body (0x12C) gives the header bytes
            // 0x2C, 0x01, 0x00, 0x00.
            frame[0] = (byte)body.Length;
            frame[1] = (byte)(body.Length >> 8);
            frame[2] = (byte)(body.Length >> 16);
            frame[3] = (byte)(body.Length >> 24);
            Buffer.BlockCopy(body, 0, frame, 4, body.Length);

            // Interleaved multi-megabyte frames from two writers would corrupt each other.
            await _writeGate.WaitAsync(token).ConfigureAwait(false);
            // The gate wait sits before this try, so Release runs only after the permit was
            // actually taken. A wait cancelled by the token throws without closing the channel.
            try
            {
                await _stream.WriteAsync(frame, 0, frame.Length, token).ConfigureAwait(false);
                await _stream.FlushAsync(token).ConfigureAwait(false);
            }
            catch (IOException ex)
            {
                // After a failed write the frame boundary on the stream is unknown, so the channel
                // is closed and every pending request fails.
                Close();
                throw new ReferencePipeException("The connection to the Reference Library was lost.", ex);
            }
            catch (ObjectDisposedException ex)
            {
                Close();
                throw new ReferencePipeException("The connection to the Reference Library is closed.", ex);
            }
            catch (OperationCanceledException)
            {
                // A cancelled write may also leave a partial frame on the stream.
                Close();
                throw;
            }
            finally
            {
                _writeGate.Release();
            }
        }

        private async Task ReadLoopAsync()
        {
            byte[] header = new byte[4];
            try
            {
                while (IsOpen)
                {
                    // A zero-byte read before the header or body is complete counts as end of
                    // stream and ends the loop.
                    if (!await ReadExactlyAsync(header, 4).ConfigureAwait(false)) break;
                    // Decodes the same little-endian order that SendAsync writes. A zero, negative
                    // or oversized length ends the loop, because the rest of the stream can no
                    // longer be split into frames.
                    int length = header[0] | (header[1] << 8) | (header[2] << 16) | (header[3] << 24);
                    if (length <= 0 || length > 64 * 1024 * 1024) break;

                    byte[] body = new byte[length];
                    if (!await ReadExactlyAsync(body, length).ConfigureAwait(false)) break;

                    PipeEnvelope envelope;
                    try
                    {
                        envelope = Json.Read<PipeEnvelope>(Encoding.UTF8.GetString(body));
                    }
                    catch (Exception)
                    {
                        // Nothing can be matched or answered; the stream may be desynchronized.
                        return;
                    }
                    // An envelope without an id can't be matched or answered, so reading stops and
                    // the channel closes.
                    if (envelope == null || envelope.Id == null) break;

                    if (envelope.Kind == "response")
                    {
                        TaskCompletionSource<PipeEnvelope> completion;
                        // A response whose id is no longer pending, such as one for a cancelled
                        // request, is dropped.
                        if (_pending.TryGetValue(envelope.Id, out completion)) completion.TrySetResult(envelope);
                    }
                    else if (envelope.Kind == "request")
                    {
                        // Requests are answered off the read loop so a slow handler doesn't hold
                        // up later frames. Envelopes of any other kind are ignored.
                        Task.Run(() => AnswerAsync(envelope));
                    }
                }
            }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            catch (OperationCanceledException) { }
            finally
            {
                // This runs on every exit path, including the early return after unreadable JSON.
                Close();
            }
        }

        private async Task AnswerAsync(PipeEnvelope request)
        {
            var response = new PipeEnvelope { Id = request.Id, Kind = "response" };
            Func<string, CancellationToken, Task<string>> handler;
            lock (_handlers)
            {
                // A null method is looked up as the empty string rather than throwing.
                _handlers.TryGetValue(request.Method ?? string.Empty, out handler);
            }
            if (handler == null)
            {
                response.Error = "Not supported: " + request.Method;
            }
            else
            {
                // A handler exception is sent back as the error text. The handler's token is
                // cancelled when the channel closes.
                try { response.Payload = await handler(request.Payload, _closing.Token).ConfigureAwait(false); }
                catch (Exception ex) { response.Error = ex.Message; }
            }
            // A reply that can't be sent is dropped. For a lost or closed stream, SendAsync has
            // already closed the channel.
            try { await SendAsync(response, CancellationToken.None).ConfigureAwait(false); }
            catch (ReferencePipeException) { }
        }

        /// <summary>
        /// Loops because a stream read can return fewer bytes than asked for. Returns false on end
        /// of stream, even partway through the buffer.
        /// </summary>
        private async Task<bool> ReadExactlyAsync(byte[] buffer, int count)
        {
            int read = 0;
            while (read < count)
            {
                int n = await _stream.ReadAsync(buffer, read, count - read, _closing.Token).ConfigureAwait(false);
                if (n == 0) return false;
                read += n;
            }
            return true;
        }

        private void Close()
        {
            // Only the first caller gets past this exchange, so the cleanup below and the Closed
            // event happen once.
            if (Interlocked.Exchange(ref _closed, 1) != 0) return;
            try { _closing.Cancel(); } catch (ObjectDisposedException) { }
            // Pending requests fail with an exception instead of waiting forever.
            foreach (var item in _pending) item.Value.TrySetException(new ReferencePipeException("The connection to the Reference Library was closed."));
            try { _stream.Dispose(); } catch (IOException) { }
            if (Closed != null) Closed(this, EventArgs.Empty);
        }

        public void Dispose() => Close();

        /// <summary>DataContract JSON, so [DataContract] types map without a third-party JSON dependency.</summary>
        internal static class Json
        {
            /// <summary>
            /// Null serializes to a null string, so a null payload is left out of the envelope's
            /// JSON.
            /// </summary>
            public static string Write<T>(T value)
            {
                if (value == null) return null;
                var serializer = new DataContractJsonSerializer(typeof(T), Settings);
                using (var stream = new MemoryStream())
                {
                    serializer.WriteObject(stream, value);
                    return Encoding.UTF8.GetString(stream.ToArray());
                }
            }

            /// <summary>
            /// Null or empty JSON reads as default(T), which is null for reference types.
            /// </summary>
            public static T Read<T>(string json)
            {
                if (string.IsNullOrEmpty(json)) return default(T);
                var serializer = new DataContractJsonSerializer(typeof(T), Settings);
                using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(json)))
                {
                    return (T)serializer.ReadObject(stream);
                }
            }

            private static readonly DataContractJsonSerializerSettings Settings = new DataContractJsonSerializerSettings
            {
                UseSimpleDictionaryFormat = true
            };
        }
    }

    /// <summary>The one envelope shape the whole transport uses.</summary>
    [DataContract]
    public sealed class PipeEnvelope
    {
        /// <summary>
        /// Id and Kind are always written. The read loop acts only on the kinds "request" and
        /// "response".
        /// </summary>
        [DataMember(Name = "id", Order = 0)] public string Id { get; set; }
        [DataMember(Name = "kind", Order = 1)] public string Kind { get; set; }
        [DataMember(Name = "method", Order = 2, EmitDefaultValue = false)] public string Method { get; set; }
        /// <summary>
        /// Payload holds the body already serialized to JSON, so it travels as an escaped string
        /// inside the envelope's JSON.
        /// </summary>
        [DataMember(Name = "payload", Order = 3, EmitDefaultValue = false)] public string Payload { get; set; }
        [DataMember(Name = "error", Order = 4, EmitDefaultValue = false)] public string Error { get; set; }
    }
}
