/*
 * Wraps a PipeChannel with typed calls to the Reference Library, starting with a hello exchange
 * that checks both sides use protocol version 1. ReferencePipeException carries transport and
 * protocol errors, and HelloRequest is the handshake body sent as JSON.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;

namespace Impression.References.Pipe
{
    /// <summary>
    /// Client for the Reference Library's pipe protocol.
    /// </summary>
    public sealed partial class ReferencePipeClient : IDisposable
    {
        public const int ProtocolVersion = 1;

        public ReferencePipeClient(PipeChannel channel)
        {
            _channel = channel ?? throw new ArgumentNullException("channel");
        }

        public async Task<HelloResponse> HelloAsync(HelloRequest request, CancellationToken token)
        {
            if (request == null) throw new ArgumentNullException("request");
            // Any version the caller set is overwritten, so the hello always announces this
            // client's version.
            request.ProtocolVersion = ProtocolVersion;
            var response = await _channel.RequestAsync<HelloRequest, HelloResponse>(PipeMethods.Hello, request, token).ConfigureAwait(false);
            // A mismatched version throws. A null response is returned as is, with no version
            // check.
            if (response != null && response.ProtocolVersion != ProtocolVersion)
            {
                throw new ReferencePipeException("The Reference Library speaks protocol " + response.ProtocolVersion +
                    "; this assistant speaks " + ProtocolVersion + ".");
            }
            return response;
        }
    }

    public sealed class ReferencePipeException : Exception
    {
        public ReferencePipeException(string message) : base(message) { }
        public ReferencePipeException(string message, Exception inner) : base(message, inner) { }
    }

    [DataContract]
    public sealed class HelloRequest
    {
        [DataMember(Name = "protocolVersion")] public int ProtocolVersion { get; set; } = ReferencePipeClient.ProtocolVersion;
        [DataMember(Name = "client")] public string Client { get; set; }
        /// <summary>
        /// ClientVersion and EmbeddingModel are left out of the JSON when null; the other members
        /// are always written.
        /// </summary>
        [DataMember(Name = "clientVersion", EmitDefaultValue = false)] public string ClientVersion { get; set; }
        [DataMember(Name = "provider")] public string Provider { get; set; }
        [DataMember(Name = "governmentBoundary")] public bool GovernmentBoundary { get; set; }
        [DataMember(Name = "embeddingModel", EmitDefaultValue = false)] public string EmbeddingModel { get; set; }
        [DataMember(Name = "answers")] public List<string> Answers { get; set; } = new List<string>();
    }
}
