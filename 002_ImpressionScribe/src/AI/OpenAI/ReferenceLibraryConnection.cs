using System;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using Impression.References.Pipe;
using Task = System.Threading.Tasks.Task;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// The single connection Impression Scribe has to the Reference Library program. This only
    /// supplies the model to it: the figure analysis, which is the model reading images, and the
    /// text embeddings.
    /// </summary>
    public sealed class ReferenceLibraryConnection : IDisposable
    {
        public const string ClientName = "Smart Content Assistant";

        public static ReferenceLibraryConnection Current { get; private set; }

        private readonly object _gate = new object();
        private ReferencePipeClient _client;
        private volatile FigureDescriber _describer;
        private string _identity;
        private int _attempt;
        private System.Threading.Timer _timer;
        private Func<string> _identityProvider;
        private Func<IFigureVisionModel> _visionProvider;
        private Func<ITextEmbeddingModel> _embedderProvider;
        private Func<string> _rootProvider;
        private string _clientVersion;
        private int _checking;

        /// <summary>How often Scribe looks, in case the Reference Library has to be started after all.</summary>
        public static readonly TimeSpan WatchInterval = TimeSpan.FromSeconds(15);

        public ReferenceLibraryConnection()
        {
            Current = this;
        }

        public void CancelDescribing()
        {
            _describer?.Cancel();
        }

        public void ResumeDescribing()
        {
            _describer?.Resume();
        }

        /// <summary>Raised (on a background thread) when the connection comes or goes.</summary>
        public event EventHandler StateChanged;

        /// <summary>Raised when the Reference Library has indexed or removed something. The pipe says there is a change; it does not say which document. So do not act on specific documents here. Look again, and only then change anything.</summary>
        public event EventHandler<LibraryChangedNotice> LibraryChanged;

        public bool IsConnected { get { lock (_gate) return _client != null && _client.IsConnected; } }

        public HelloResponse Server { get { lock (_gate) return _client != null && _client.IsConnected ? _client.Server : null; } }

        public ReferencePipeClient Client { get { lock (_gate) return _client != null && _client.IsConnected ? _client : null; } }

        public static string IdentityOf(Impression.DB.ContentDatabase database)
        {
            if (database is Impression.DB.MDBContentDatabase mdb) return ReferencePipe.MdbIdentity(mdb.Filename);
            if (database is Impression.DB.SQLContentDatabase sql) return ReferencePipe.SqlIdentity(sql.Connector?.ConnectorDataSource, sql.ContentCatalog, sql.DBId);
            return null;
        }

        public async System.Threading.Tasks.Task<bool> ConnectAsync(string projectIdentity, IFigureVisionModel vision, ITextEmbeddingModel embedder, string clientVersion, CancellationToken token)
        {
            int attempt;
            lock (_gate)
            {
                // Each call takes a new attempt number; a slower earlier call that finishes later
                // sees the number has moved on and throws its client away instead of replacing the
                // newer one.
                attempt = ++_attempt;
                // Already connected for the same project, compared without regard to case, so
                // nothing is torn down.
                if (_client != null && _client.IsConnected && string.Equals(_identity, projectIdentity, StringComparison.OrdinalIgnoreCase)) return true;
            }

            // Whatever was open before is closed before a new client is built, even when the new
            // one then fails to connect.
            Disconnect();
            // With no project or no vision model there is nothing to lend, so the call stops with
            // everything disconnected.
            if (string.IsNullOrWhiteSpace(projectIdentity) || vision == null) return false;

            var client = new ReferencePipeClient(projectIdentity);
            var describer = new FigureDescriber(vision);
            // The describer is kept outside the lock so CancelDescribing and ResumeDescribing can
            // reach it without waiting on the gate.
            _describer = describer;
            client.OnDescribeFigures(describer.DescribeAsync);
            client.OnLibraryChanged(notice => LibraryChanged?.Invoke(this, notice));
            // Without an embedder no embedding handler is registered, and the hello below sends a
            // null embedding model.
            if (embedder != null)
                client.OnEmbed(async (request, ct) =>
                {
                    // A request with no texts is treated as an empty list rather than passed on as
                    // null.
                    var vectors = await embedder.EmbedAsync(request?.Texts ?? new System.Collections.Generic.List<string>(), ct).ConfigureAwait(false);
                    return new EmbedResponse { Provider = embedder.Provider, Model = embedder.Model, Vectors = vectors.Select(ReferencePipe.EncodeVector).ToList() };
                });
            client.Disconnected += (s, e) => { Trace.TraceInformation("[ReferenceLibrary] The Reference Library closed the connection."); StateChanged?.Invoke(this, EventArgs.Empty); };

            bool connected;
            try
            {
                // The 400 is passed to the pipe client's ConnectAsync as is; cancellation is let
                // through, while other failures only return false.
                connected = await client.ConnectAsync(new HelloRequest { Client = ClientName, ClientVersion = clientVersion, Provider = vision.Provider, GovernmentBoundary = false, EmbeddingModel = embedder?.Model }, 400, token).ConfigureAwait(false);
            }
            catch (Exception ex) when (!(ex is OperationCanceledException))
            {
                Trace.TraceWarning("[ReferenceLibrary] Could not connect: " + ex.Message);
                client.Dispose();
                return false;
            }
            if (!connected) { client.Dispose(); return false; }

            lock (_gate)
            {
                // A newer attempt began while this one was connecting, so this client is not kept.
                if (attempt != _attempt) { client.Dispose(); return false; }
                _client = client;
                _identity = projectIdentity;
            }
            Trace.TraceInformation("[ReferenceLibrary] Connected to " + client.Server?.Server + " for " + client.Server?.LibraryFolder);
            // Raised on whatever thread finished the connect, not on the UI thread.
            StateChanged?.Invoke(this, EventArgs.Empty);
            return true;
        }

        /// <summary>Decides whether an excerpt genuinely supports its claim. Supplied by ScribeAI when the connection is opened, because the judge needs the model, not the pipe.</summary>
        public Func<ExcerptJudge> JudgeProvider { get; set; }

        public ExcerptJudge Judge => JudgeProvider?.Invoke();

        /// <summary>Supplies the settings for the citation of a stored image, as they are at the moment. Supplied by ScribeAI, because the settings belong to it rather than to the pipe.</summary>
        public Func<ImageReferenceGrounding> ImageGroundingProvider { get; set; }

        public ImageReferenceGrounding ImageGrounding => ImageGroundingProvider?.Invoke();

        /// <summary>Why the engine is not running, in plain words for the editor.</summary>
        public string Problem { get; private set; }

        /// <summary>
        /// Keeps the Reference Library running while a database is open. It is started only along
        /// the way: the internet path needs nothing from it, and nobody should have to go and open
        /// a second program. If it cannot be started at all the editor says so, because then
        /// 'no references' would be a lie.
        /// </summary>
        public void Watch(Func<string> identityProvider, Func<IFigureVisionModel> visionProvider, Func<ITextEmbeddingModel> embedderProvider, string clientVersion, Func<string> rootProvider = null)
        {
            _rootProvider = rootProvider;
            _identityProvider = identityProvider;
            _visionProvider = visionProvider;
            _embedderProvider = embedderProvider;
            _clientVersion = clientVersion;
            // The first call starts the timer at once and then every 15 seconds; later calls only
            // swap the providers and check straight away.
            if (_timer == null) _timer = new Timer(_ => { CheckAsync(); }, null, TimeSpan.Zero, WatchInterval);
            else Refresh();
        }

        public void Refresh()
        {
            CheckAsync();
        }

        async Task CheckAsync()
        {
            // Only one check runs at a time; a tick that arrives while one is running is dropped,
            // not queued.
            if (Interlocked.Exchange(ref _checking, 1) == 1) return;
            try
            {
                var identity = _identityProvider?.Invoke();
                var vision = _visionProvider?.Invoke();
                // No open database or no vision model means there should be no connection.
                if (identity == null || vision == null) { Disconnect(); return; }

                bool already;
                lock (_gate) already = _client != null && _client.IsConnected && string.Equals(_identity, identity, StringComparison.OrdinalIgnoreCase);
                if (already) return;

                var embedder = _embedderProvider?.Invoke();
                bool ok = await ConnectAsync(identity, vision, embedder, _clientVersion, CancellationToken.None).ConfigureAwait(false);
                // A failed connect starts the engine only when a root provider was given; without
                // one the Problem text is left as it was.
                if (!ok && _rootProvider != null)
                {
                    string problem;
                    // Start also returns true when it started the engine less than a minute ago,
                    // so the retries below still run.
                    if (ReferenceLibraryEngine.Start(identity, _rootProvider(), out problem))
                    {
                        // Up to 30 tries 300 ms apart, so about 9 seconds, for the new engine to
                        // open its pipe.
                        for (int i = 0; i < 30 && !ok; i++) { await Task.Delay(300).ConfigureAwait(false); ok = await ConnectAsync(identity, vision, embedder, _clientVersion, CancellationToken.None).ConfigureAwait(false); }
                        if (!ok) problem = "The Reference Library engine did not start. See its log in %LOCALAPPDATA%\\Impression\\ReferenceLibrary\\logs.";
                    }
                    Problem = ok ? null : problem;
                    if (!ok) StateChanged?.Invoke(this, EventArgs.Empty);
                }
                else if (ok) Problem = null;
            }
            catch (Exception ex)
            {
                // Runs from a timer with nothing awaiting it, so any failure is only traced.
                Trace.TraceWarning("[ReferenceLibrary] " + ex.Message);
            }
            finally
            {
                Interlocked.Exchange(ref _checking, 0);
            }
        }

        /// <summary>
        /// The references to search when generating for a given lesson, or with no lesson at all
        /// for any other prompt. When a lesson is given, only the references ticked for that
        /// lesson (indexed or described ones) are used.
        /// </summary>
        public async System.Threading.Tasks.Task<Tuple<LibraryReferenceSource, System.Collections.Generic.HashSet<string>>> GetSourceAsync(CancellationToken token, string lessonId = null)
        {
            // Client is null unless connected, so a disconnected library gives no source.
            var client = Client;
            if (client == null) return null;
            try
            {
                var status = await client.GetImportStatusAsync(token).ConfigureAwait(false);
                // Only documents at the "indexed" or "described" stage can be searched; the others
                // are still being imported.
                var searchable = (status?.Documents ?? new System.Collections.Generic.List<LibraryDocumentStatus>()).Where(d => d.Stage == "indexed" || d.Stage == "described").ToList();

                if (lessonId != null)
                {
                    var ticked = await client.GetLessonReferencesAsync(lessonId, token).ConfigureAwait(false);
                    // A null reply counts as nothing ticked.
                    var tickedIds = new System.Collections.Generic.HashSet<string>(ticked?.DocumentIds ?? new System.Collections.Generic.List<string>(), StringComparer.OrdinalIgnoreCase);
                    // Nothing ticked is deliberate: then this lesson has no references at all,
                    // and none are used for it.
                    searchable = searchable.Where(d => tickedIds.Contains(d.Id)).ToList();
                }
                // Null, not an empty source, when nothing is searchable, which callers can treat
                // as having no references.
                if (searchable.Count == 0) return null;
                var source = new LibraryReferenceSource(client, searchable.Select(d => new Impression.References.ReferenceDocument { Id = d.Id, Title = d.Title, Kind = "document" }));
                // Documents without a content hash are left out of the hash set but stay in the
                // source.
                var hashes = new System.Collections.Generic.HashSet<string>(searchable.Where(d => !string.IsNullOrEmpty(d.ContentHash)).Select(d => d.ContentHash), StringComparer.OrdinalIgnoreCase);
                return Tuple.Create(source, hashes);
            }
            catch (Exception ex) when (!(ex is OperationCanceledException))
            {
                Trace.TraceWarning("[ReferenceLibrary] " + ex.Message);
                return null;
            }
        }

        /// <summary>The hash of a file's contents, which is how a figure names an image.</summary>
        public static string HashOf(string path)
        {
            using (var sha = SHA256.Create())
            using (var stream = System.IO.File.OpenRead(path))
                return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", string.Empty);
        }

        public void Disconnect()
        {
            ReferencePipeClient previous;
            // The client is taken out under the lock but disposed outside it, so a Disposed
            // handler that reads IsConnected cannot deadlock.
            lock (_gate) { previous = _client; _client = null; _identity = null; }
            // StateChanged is raised only when there was a client to close.
            if (previous != null) { previous.Dispose(); StateChanged?.Invoke(this, EventArgs.Empty); }
        }

        public void Dispose()
        {
            // The timer is stopped before disconnecting so a tick cannot reconnect straight after.
            _timer?.Dispose(); _timer = null; _identityProvider = null;
            Disconnect();
        }
    }
}
