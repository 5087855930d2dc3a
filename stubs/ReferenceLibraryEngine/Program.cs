// Stand-in for the Reference Library engine (Impression.ReferenceLibrary.exe), the separate program
// that Scribe starts per project (002 AI/OpenAI/ReferenceLibraryEngine.cs) and that is not in the
// repository. Started the same way: --engine <identity> --root <projectRoot> --parent <pid>. It
// answers the named-pipe protocol of 004 (Impression.References.Pipe) for plain-text documents.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO.Pipes;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Impression.References.Pipe;

namespace Impression.ReferenceLibrary
{
    /// <summary>
    /// Reads --engine, --root and --parent as flag-value pairs and returns 2 when the identity or
    /// root is missing. It serves the project's Library on the pipe named for the identity, and a
    /// background thread checks once a second and exits the process when the parent process is
    /// gone. EngineServer opens a new pipe instance for each connection and registers one handler
    /// per protocol method, each calling the Library directly. It sends LibraryChanged notices only
    /// to channels whose hello listed that method, and forgets a channel when it closes.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            string identity = null, root = null;
            int parent = 0;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--engine": identity = args[i + 1]; break;
                    case "--root": root = args[i + 1]; break;
                    case "--parent": int.TryParse(args[i + 1], out parent); break;
                }
            }
            if (string.IsNullOrWhiteSpace(identity) || string.IsNullOrWhiteSpace(root))
            {
                Console.Error.WriteLine("Usage: Impression.ReferenceLibrary --engine <identity> --root <projectRoot> [--parent <pid>]");
                return 2;
            }

            var server = new EngineServer(new Library(root), ReferencePipe.NameFor(identity));
            if (parent > 0) new Thread(() => WatchParent(parent)) { IsBackground = true }.Start();
            Console.Error.WriteLine("[ReferenceLibrary] Serving " + identity + " on " + server.PipeName);
            server.RunAsync(CancellationToken.None).GetAwaiter().GetResult();
            return 0;
        }

        /// <summary>The engine lives as long as the program that started it.</summary>
        private static void WatchParent(int pid)
        {
            while (true)
            {
                try { using (var process = Process.GetProcessById(pid)) if (process.HasExited) break; }
                catch (ArgumentException) { break; }
                Thread.Sleep(1000);
            }
            Environment.Exit(0);
        }
    }

    /// <summary>Accepts connections on the project's pipe and answers each one from the library.</summary>
    public sealed class EngineServer
    {
        private readonly Library _library;
        private readonly List<PipeChannel> _listeners = new List<PipeChannel>();

        public EngineServer(Library library, string pipeName)
        {
            _library = library;
            PipeName = pipeName;
            _library.Changed += Broadcast;
        }

        public string PipeName { get; }

        public async Task RunAsync(CancellationToken token)
        {
            while (!token.IsCancellationRequested)
            {
                var pipe = new NamedPipeServerStream(PipeName, PipeDirection.InOut, NamedPipeServerStream.MaxAllowedServerInstances,
                    PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
                await pipe.WaitForConnectionAsync(token).ConfigureAwait(false);
                Serve(new PipeChannel(pipe));
            }
        }

        private void Serve(PipeChannel channel)
        {
            var library = _library;
            channel.Handle<HelloRequest, HelloResponse>(PipeMethods.Hello, (request, token) =>
            {
                // Only a client that answers change notices is sent them.
                if (request?.Answers != null && request.Answers.Contains(PipeMethods.LibraryChanged))
                    lock (_listeners) _listeners.Add(channel);
                return Task.FromResult(new HelloResponse { ProtocolVersion = ReferencePipeClient.ProtocolVersion, Server = "Reference Library stand-in 1.0", LibraryFolder = library.Folder });
            });
            channel.Handle<ImportStatusRequest, ImportStatusResponse>(PipeMethods.ImportStatus, (r, t) => Task.FromResult(library.Status()));
            channel.Handle<SearchRequest, SearchResponse>(PipeMethods.Search, (r, t) => Task.FromResult(library.Search(r)));
            channel.Handle<SectionRequest, SectionResponse>(PipeMethods.GetSection, (r, t) => Task.FromResult(library.GetSection(r.HitId)));
            channel.Handle<PageImageRequest, PageImageResponse>(PipeMethods.GetPageImage, (r, t) => Task.FromResult(library.GetPageImage(r.DocumentId, r.Page)));
            channel.Handle<AddDocumentsRequest, WorkResponse>(PipeMethods.AddDocuments, (r, t) => Task.FromResult(library.Add(r.Paths)));
            channel.Handle<RemoveDocumentRequest, WorkResponse>(PipeMethods.RemoveDocument, (r, t) => Task.FromResult(library.Remove(r.DocumentId)));
            channel.Handle<RetryRequest, WorkResponse>(PipeMethods.Retry, (r, t) => Task.FromResult(library.Retry()));
            channel.Handle<DescribeDocumentRequest, WorkResponse>(PipeMethods.DescribeDocument, (r, t) => Task.FromResult(library.Describe(r.DocumentId, r.FigureIds)));
            channel.Handle<SaveDescriptionRequest, WorkResponse>(PipeMethods.SaveDescription, (r, t) => Task.FromResult(library.NoFigure(r.DocumentId, r.FigureId)));
            channel.Handle<SetFigureIgnoredRequest, WorkResponse>(PipeMethods.SetFigureIgnored, (r, t) => Task.FromResult(library.NoFigure(r.DocumentId, r.FigureId)));
            channel.Handle<FiguresRequest, FiguresResponse>(PipeMethods.GetFigures, (r, t) => Task.FromResult(library.Figures(r.DocumentId)));
            channel.Handle<FigureImageRequest, FigureImageResponse>(PipeMethods.GetFigureImage, (r, t) => Task.FromResult(library.FigureImage(r.DocumentId, r.FigureId)));
            channel.Handle<LessonReferences, WorkResponse>(PipeMethods.SetLessonReferences, (r, t) => Task.FromResult(library.SetLessonReferences(r)));
            channel.Handle<LessonReferencesRequest, LessonReferences>(PipeMethods.GetLessonReferences, (r, t) => Task.FromResult(library.GetLessonReferences(r.LessonId)));
            channel.Handle<ProposeExcerptRequest, ProposeExcerptResponse>(PipeMethods.ProposeExcerpt, (r, t) => Task.FromResult(library.ProposeExcerpt(r.DocumentId, r.Topic)));
            channel.Handle<CreateExcerptRequest, WorkResponse>(PipeMethods.CreateExcerpt, (r, t) => Task.FromResult(library.CreateExcerpt(r)));
            channel.Closed += (s, e) => { lock (_listeners) _listeners.Remove(channel); };
            channel.Start();
        }

        private void Broadcast(LibraryChangedNotice notice)
        {
            List<PipeChannel> listeners;
            lock (_listeners) listeners = _listeners.ToList();
            foreach (var channel in listeners)
                channel.RequestAsync<LibraryChangedNotice, NoticeReceived>(PipeMethods.LibraryChanged, notice, CancellationToken.None)
                    .ContinueWith(t => Console.Error.WriteLine("[ReferenceLibrary] Notice not delivered: " + t.Exception.InnerException.Message), TaskContinuationOptions.OnlyOnFaulted);
        }
    }
}
