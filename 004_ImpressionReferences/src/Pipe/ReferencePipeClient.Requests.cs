/*
 * Connects the assistant to a running Reference Library over a named pipe and exposes each library
 * request as a typed method. Callers first register optional handlers for the calls the library
 * makes back, then call ConnectAsync once. ConnectAsync opens the pipe, attaches those handlers to
 * a new PipeChannel, starts it, and performs the hello handshake, which advertises the callbacks
 * it answers and checks the protocol version. Every request method afterwards goes through the
 * Channel property, which throws while no channel exists. The channel's Closed event is relayed as
 * Disconnected.
 */
using System;
using System.Collections.Generic;
using System.IO.Pipes;
using System.Threading;
using System.Threading.Tasks;
using Impression.References.Pipe;

namespace Impression.References.Pipe
{
    public sealed partial class ReferencePipeClient : IDisposable
    {
        /// <summary>
        /// Fixed at construction and never null; the pipe name is derived from it.
        /// </summary>
        private readonly string _projectIdentity;
        /// <summary>
        /// Callback handlers set by OnDescribeFigures, OnEmbed and OnLibraryChanged; each stays
        /// null unless registered, and ConnectAsync attaches and advertises only the non-null ones.
        /// </summary>
        private System.Func<DescribeFiguresRequest, CancellationToken, Task<DescribeFiguresResponse>> _describe;
        private System.Func<EmbedRequest, CancellationToken, Task<EmbedResponse>> _embed;
        private Action<LibraryChangedNotice> _changed;
        /// <summary>
        /// Null until ConnectAsync has a connected pipe; once set, handler registration and a
        /// second connect are refused.
        /// </summary>
        private PipeChannel _channel;

        public ReferencePipeClient(string projectIdentity)
        {
            _projectIdentity = projectIdentity ?? throw new ArgumentNullException(nameof(projectIdentity));
        }

        /// <summary>
        /// Recomputed from the project identity on every read; ConnectAsync uses it as the pipe
        /// name on the local machine (".").
        /// </summary>
        public string PipeName => ReferencePipe.NameFor(_projectIdentity);

        /// <summary>
        /// The library's hello reply; stays null until a handshake with a matching protocol version
        /// succeeds.
        /// </summary>
        public HelloResponse Server { get; private set; }

        /// <summary>
        /// False before ConnectAsync stores a channel and whenever the channel reports it is no
        /// longer open.
        /// </summary>
        public bool IsConnected => _channel != null && _channel.IsOpen;

        /// <summary>
        /// Raised with this client as sender when the channel reports Closed.
        /// </summary>
        public event EventHandler Disconnected;

        /// <summary>
        /// Must be called before ConnectAsync, because the handler is only read when the channel is
        /// built; a later call replaces an earlier handler, and passing null clears it.
        /// </summary>
        public void OnDescribeFigures(
            System.Func<DescribeFiguresRequest, CancellationToken, Task<DescribeFiguresResponse>> handler)
        {
            if (_channel != null)
            {
                throw new InvalidOperationException("Register handlers before connecting.");
            }

            _describe = handler;
        }

        public void OnEmbed(
            System.Func<EmbedRequest, CancellationToken, Task<EmbedResponse>> handler)
        {
            if (_channel != null)
            {
                throw new InvalidOperationException("Register handlers before connecting.");
            }

            _embed = handler;
        }

        /// <summary>
        /// Same before-connect rule as OnDescribeFigures; the handler receives each notice but
        /// returns nothing to the library.
        /// </summary>
        public void OnLibraryChanged(Action<LibraryChangedNotice> handler)
        {
            if (_channel != null)
            {
                throw new InvalidOperationException("Register handlers before connecting.");
            }

            _changed = handler;
        }

        /// <summary>
        /// False when no library is running. Throws when the hello
        /// finds an incompatible protocol.
        /// </summary>
        public async Task<bool> ConnectAsync(
            HelloRequest hello, int timeoutMilliseconds, CancellationToken token)
        {
            if (_channel != null)
            {
                throw new InvalidOperationException("Already connected.");
            }

            NamedPipeClientStream pipe = new NamedPipeClientStream(
                ".", PipeName, PipeDirection.InOut, PipeOptions.Asynchronous);
            try
            {
                // Only a timeout or IOException turns into a false result; cancellation and other
                // exceptions reach the caller.
                await pipe.ConnectAsync(timeoutMilliseconds, token).ConfigureAwait(false);
            }
            catch (TimeoutException)
            {
                pipe.Dispose();
                return false;
            }
            catch (System.IO.IOException)
            {
                // The name exists but no waiting instance accepts right now.
                pipe.Dispose();
                return false;
            }

            // Handlers are attached before Start, so the channel begins running with its full set
            // of callbacks.
            PipeChannel channel = new PipeChannel(pipe);
            if (_describe != null)
            {
                channel.Handle<DescribeFiguresRequest, DescribeFiguresResponse>(
                    PipeMethods.DescribeFigures, _describe);
            }

            if (_embed != null)
            {
                channel.Handle<EmbedRequest, EmbedResponse>(
                    PipeMethods.Embed, _embed);
            }

            if (_changed != null)
            {
                // Adapts the void notice handler to the request shape: it runs the handler
                // synchronously, ignores the token and replies with an empty NoticeReceived as
                // acknowledgement.
                channel.Handle<LibraryChangedNotice, NoticeReceived>(
                    PipeMethods.LibraryChanged,
                    (notice, ct) =>
                    {
                        _changed(notice);
                        return Task.FromResult(new NoticeReceived());
                    });
            }

            // Relays the channel closing to Disconnected subscribers; with no subscribers the
            // close passes silently.
            channel.Closed += (s, e) =>
            {
                if (Disconnected != null)
                {
                    Disconnected(this, EventArgs.Empty);
                }
            };
            channel.Start();
            // Stored before the handshake so that the Dispose call in the version check below
            // reaches this channel.
            _channel = channel;

            // Advertises each registered callback without duplicating names the caller already
            // listed; e.g. with only OnEmbed registered and Answers null, the hello carries
            // ["embed"].
            hello.Answers = hello.Answers ?? new List<string>();
            if (_describe != null && !hello.Answers.Contains(PipeMethods.DescribeFigures))
            {
                hello.Answers.Add(PipeMethods.DescribeFigures);
            }

            if (_embed != null && !hello.Answers.Contains(PipeMethods.Embed))
            {
                hello.Answers.Add(PipeMethods.Embed);
            }

            if (_changed != null && !hello.Answers.Contains(PipeMethods.LibraryChanged))
            {
                hello.Answers.Add(PipeMethods.LibraryChanged);
            }

            HelloResponse shake = await channel.RequestAsync<HelloRequest, HelloResponse>(
                PipeMethods.Hello, hello, token).ConfigureAwait(false);
            // A null reply counts as a mismatch and is reported as version 0; e.g. a library on
            // version 2 against an assistant on version 3 disposes the channel and throws naming
            // both numbers.
            if (shake == null || shake.ProtocolVersion != ProtocolVersion)
            {
                Dispose();
                throw new ReferencePipeException(
                    "The Reference Library speaks protocol version "
                    + (shake?.ProtocolVersion ?? 0) + "; this assistant speaks version "
                    + ProtocolVersion
                    + ". Update the older one.");
            }

            Server = shake;
            return true;
        }

        /// <summary>
        /// Expression-bodied request methods read Channel while building the call, so without a
        /// connection they throw InvalidOperationException at the call itself rather than returning
        /// a faulted task.
        /// </summary>
        public Task<ImportStatusResponse> GetImportStatusAsync(CancellationToken token) =>
            Channel.RequestAsync<ImportStatusRequest, ImportStatusResponse>(
                PipeMethods.ImportStatus, new ImportStatusRequest(), token);

        public Task<SearchResponse> SearchAsync(SearchRequest request, CancellationToken token) =>
            Channel.RequestAsync<SearchRequest, SearchResponse>(PipeMethods.Search, request, token);

        public Task<SectionResponse> GetSectionAsync(string hitId, CancellationToken token) =>
            Channel.RequestAsync<SectionRequest, SectionResponse>(
                PipeMethods.GetSection, new SectionRequest { HitId = hitId }, token);

        public Task<PageImageResponse> GetPageImageAsync(string documentId, int page, CancellationToken token) =>
            Channel.RequestAsync<PageImageRequest, PageImageResponse>(
                PipeMethods.GetPageImage,
                new PageImageRequest { DocumentId = documentId, Page = page }, token);

        public Task<WorkResponse> AddDocumentsAsync(IEnumerable<string> paths, CancellationToken token)
        {
            AddDocumentsRequest request = new AddDocumentsRequest();
            // Each path is added to the Paths collection, which a new request must already
            // provide.
            request.Paths.AddRange(paths);
            return Channel.RequestAsync<AddDocumentsRequest, WorkResponse>(
                PipeMethods.AddDocuments, request, token);
        }

        public Task<WorkResponse> RemoveDocumentAsync(string documentId, CancellationToken token) =>
            Channel.RequestAsync<RemoveDocumentRequest, WorkResponse>(
                PipeMethods.RemoveDocument,
                new RemoveDocumentRequest { DocumentId = documentId }, token);

        public Task<WorkResponse> RetryAsync(CancellationToken token) =>
            Channel.RequestAsync<RetryRequest, WorkResponse>(
                PipeMethods.Retry, new RetryRequest(), token);

        public Task<WorkResponse> DescribeDocumentAsync(string documentId, IEnumerable<string> figureIds, CancellationToken token)
        {
            DescribeDocumentRequest request = new DescribeDocumentRequest
            {
                DocumentId = documentId,
                FigureIds = figureIds == null ? null : new List<string>(figureIds)
            };
            return Channel.RequestAsync<DescribeDocumentRequest, WorkResponse>(
                PipeMethods.DescribeDocument, request, token);
        }

        public Task<WorkResponse> SaveDescriptionAsync(
            string documentId, string figureId, string text, CancellationToken token) =>
            Channel.RequestAsync<SaveDescriptionRequest, WorkResponse>(
                PipeMethods.SaveDescription,
                new SaveDescriptionRequest { DocumentId = documentId, FigureId = figureId, Text = text }, token);

        public Task<WorkResponse> SetFigureIgnoredAsync(
            string documentId, string figureId, bool ignored, CancellationToken token) =>
            Channel.RequestAsync<SetFigureIgnoredRequest, WorkResponse>(
                PipeMethods.SetFigureIgnored,
                new SetFigureIgnoredRequest { DocumentId = documentId, FigureId = figureId, Ignored = ignored }, token);

        public Task<FiguresResponse> GetFiguresAsync(string documentId, CancellationToken token) =>
            Channel.RequestAsync<FiguresRequest, FiguresResponse>(
                PipeMethods.GetFigures, new FiguresRequest { DocumentId = documentId }, token);

        /// <summary>
        /// Being async, this method reports a missing connection as a faulted task rather than a
        /// throw at the call.
        /// </summary>
        public async Task<byte[]> GetFigureImageAsync(string documentId, string figureId, CancellationToken token)
        {
            FigureImageResponse response = await Channel.RequestAsync<FigureImageRequest, FigureImageResponse>(
                PipeMethods.GetFigureImage,
                new FigureImageRequest { DocumentId = documentId, FigureId = figureId }, token).ConfigureAwait(false);
            // A null response or a null or empty PngBase64 yields null instead of an empty array;
            // a malformed string makes Convert throw FormatException.
            return string.IsNullOrEmpty(response?.PngBase64)
                ? null
                : Convert.FromBase64String(response.PngBase64);
        }

        public Task<LessonReferences> GetLessonReferencesAsync(string lessonId, CancellationToken token) =>
            Channel.RequestAsync<LessonReferencesRequest, LessonReferences>(
                PipeMethods.GetLessonReferences,
                new LessonReferencesRequest { LessonId = lessonId }, token);

        public Task<WorkResponse> SetLessonReferencesAsync(LessonReferences references, CancellationToken token) =>
            Channel.RequestAsync<LessonReferences, WorkResponse>(
                PipeMethods.SetLessonReferences, references, token);

        public Task<ProposeExcerptResponse> ProposeExcerptAsync(string documentId, string topic, CancellationToken token) =>
            Channel.RequestAsync<ProposeExcerptRequest, ProposeExcerptResponse>(
                PipeMethods.ProposeExcerpt,
                new ProposeExcerptRequest { DocumentId = documentId, Topic = topic }, token);

        public Task<WorkResponse> CreateExcerptAsync(CreateExcerptRequest request, CancellationToken token) =>
            Channel.RequestAsync<CreateExcerptRequest, WorkResponse>(
                PipeMethods.CreateExcerpt, request, token);

        /// <summary>
        /// Shared gate for every request method: throws until ConnectAsync has stored a channel.
        /// </summary>
        private PipeChannel Channel
        {
            get
            {
                if (_channel == null)
                {
                    throw new InvalidOperationException("Not connected to the Reference Library.");
                }

                return _channel;
            }
        }

        public void Dispose()
        {
            // Does nothing before a channel exists; the handshake-failure path in ConnectAsync
            // also calls it.
            _channel?.Dispose();
        }
    }
}
