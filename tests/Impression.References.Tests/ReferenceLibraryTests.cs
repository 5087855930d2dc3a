/*
 * Exercises the reference library over its named pipe: adding documents and watching them reach
 * the "indexed" stage, searching and reading sections through LibraryReferenceSource, and merging
 * sources in CompositeReferenceSource. It also covers per-lesson document lists and how server
 * errors, unknown methods and a vanished server reach the caller. Most tests start an Engine,
 * connect a ReferencePipeClient and, through LibraryWithDocumentsAsync, load two small text
 * manuals before querying. ListSource supplies a fixed second source, so the composite's merged
 * order can be worked out by hand.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Impression.References.Pipe;
using Xunit;

namespace Impression.References.Tests
{
    public class ReferenceLibraryTests
    {
        /// <summary>
        /// Headings start with "#", and the form feed before "## Continuity" begins a second page.
        /// The tests therefore expect the Battery section on page 2 and a "[Page 2]" marker in the
        /// companion file.
        /// </summary>
        private const string Multimeter = "# Safety\nNever measure above 600 V.\n\n# Measuring voltage\nSet the dial to V and touch the probes to the circuit.\n\f"
            + "## Continuity\nSet the dial to the beeper symbol.\n\n# Battery\nReplace the 9 V battery when the battery indicator shows.\n";
        /// <summary>
        /// Headings here are numbered lines rather than "#" lines. The composite test still expects
        /// "Torque wrench" and "Storage" as section paths.
        /// </summary>
        private const string Torque = "1 Torque wrench\nSet the torque on the handle scale before use.\n\n2 Storage\nStore the wrench at its lowest torque setting.\n";

        /// <summary>
        /// Returns only once Engine.IndexedAsync sees both documents indexed, so callers can search
        /// at once. The caller owns and disposes the returned client.
        /// </summary>
        private static async Task<ReferencePipeClient> LibraryWithDocumentsAsync(Engine engine)
        {
            var client = await engine.ConnectAsync();
            Assert.True((await client.AddDocumentsAsync(new[] { engine.WriteText("multimeter.txt", Multimeter), engine.WriteText("torque.txt", Torque) }, CancellationToken.None)).Accepted);
            await Engine.IndexedAsync(client, 2);
            return client;
        }

        [Fact]
        public async Task HelloThenAddedDocumentsAreAnnouncedAndListed()
        {
            using var engine = new Engine();
            // RunContinuationsAsynchronously keeps the code after the await from running inline on
            // the notice callback that calls TrySetResult.
            var indexed = new TaskCompletionSource<LibraryChangedNotice>(TaskCreationOptions.RunContinuationsAsynchronously);
            using var client = await engine.ConnectAsync(c => c.OnLibraryChanged(n =>
            {
                // A notice may come for each stage change. Only the first one with both documents
                // indexed completes the task, and later matches are ignored by TrySetResult.
                if (n.Status?.Documents.Count == 2 && n.Status.Documents.All(d => d.Stage == "indexed")) indexed.TrySetResult(n);
            }));
            // ConnectAsync has already done the hello exchange. It reports protocol version 1 and
            // a library folder named ReferenceLibrary under the engine root.
            Assert.Equal(1, client.Server.ProtocolVersion);
            Assert.Equal(Path.Combine(engine.Root, "ReferenceLibrary"), client.Server.LibraryFolder);

            Assert.True((await client.AddDocumentsAsync(new[] { engine.WriteText("multimeter.txt", Multimeter), engine.WriteText("torque.txt", Torque) }, CancellationToken.None)).Accepted);
            // The ten-second cap turns a stalled indexer into a failure instead of a hung test.
            await indexed.Task.WaitAsync(TimeSpan.FromSeconds(10));

            var status = await client.GetImportStatusAsync(CancellationToken.None);
            var multimeter = status.Documents.Single(d => d.FileName == "multimeter.txt");
            Assert.Equal("indexed", multimeter.Stage);
            Assert.False(string.IsNullOrEmpty(multimeter.ContentHash));
            Assert.Contains("[Page 2]", File.ReadAllText(multimeter.CompanionFile));
        }

        [Fact]
        public async Task LibrarySourceFindsTheSectionWithTheWordsAndReadsItWhole()
        {
            using var engine = new Engine();
            using var client = await LibraryWithDocumentsAsync(engine);
            var source = await LibraryReferenceSource.CreateAsync(client, CancellationToken.None);
            Assert.Equal(2, source.Documents.Count);

            var result = await source.SearchAsync(new ReferenceQuery { Text = "battery indicator", MaxResults = 3 }, CancellationToken.None);
            var hit = result.Hits.First();
            Assert.Equal("Battery", hit.SectionPath);
            Assert.Equal(2, hit.Page);
            // A hit id is the document id, a "-" and a further part, and GetSectionAsync takes it
            // back whole.
            Assert.StartsWith(hit.DocumentId + "-", hit.Id);

            var section = await source.GetSectionAsync(hit.Id, CancellationToken.None);
            Assert.Contains("9 V battery", section.Text);
            Assert.Equal(2, section.PageStart);

            // A document's title is its file name without the extension. The word "battery"
            // appears only in the multimeter text, so a search scoped to the torque manual must
            // find nothing.
            var torqueOnly = source.Documents.Single(d => d.Title == "torque").Id;
            var scoped = await source.SearchAsync(new ReferenceQuery { Text = "battery", DocumentIds = new[] { torqueOnly } }, CancellationToken.None);
            Assert.Empty(scoped.Hits);
        }

        [Fact]
        public async Task CompositeInterleavesByRankAndRoutesSectionsToTheLibrary()
        {
            using var engine = new Engine();
            using var client = await LibraryWithDocumentsAsync(engine);
            var library = await LibraryReferenceSource.CreateAsync(client, CancellationToken.None);
            var notes = new ListSource();
            // The null entry is deliberate. The composite must be built with it and still search
            // and route.
            var composite = new CompositeReferenceSource(new IReferenceSource[] { library, null, notes });

            var result = await composite.SearchAsync(new ReferenceQuery { Text = "torque setting", MaxResults = 3 }, CancellationToken.None);

            Assert.Equal(ReferenceSourceCapabilities.Citations, composite.Capabilities);
            // The test expects the library's Storage hit, then notes 1, then Torque wrench, then
            // the keyword hit; notes 2 is left out at MaxResults 3. "SectionPath ?? Kind" shows
            // "keyword" for the hit that has no section path.
            Assert.Equal(new[] { "Storage", "notes 1", "Torque wrench", "keyword" }, result.Hits.Select(h => h.SectionPath ?? h.Kind));
            Assert.Contains("handle scale", (await composite.GetSectionAsync(result.Hits[2].Id, CancellationToken.None)).Text);
            // A notes id resolves to null without the NotSupportedException from
            // ListSource.GetSectionAsync reaching the test.
            Assert.Null(await composite.GetSectionAsync("notes-1", CancellationToken.None));
        }

        [Fact]
        public async Task LessonReferencesAreKeptPerLesson()
        {
            using var engine = new Engine();
            using var client = await LibraryWithDocumentsAsync(engine);
            // ids keeps the order of GetImportStatusAsync, so ids[1] is simply the second listed
            // document.
            var ids = (await client.GetImportStatusAsync(CancellationToken.None)).Documents.Select(d => d.Id).ToList();

            var saved = new LessonReferences { LessonId = "lesson-7" };
            saved.DocumentIds.Add(ids[1]);
            Assert.True((await client.SetLessonReferencesAsync(saved, CancellationToken.None)).Accepted);

            Assert.Equal(new[] { ids[1] }, (await client.GetLessonReferencesAsync("lesson-7", CancellationToken.None)).DocumentIds);
            // A lesson that was never saved reads back as an empty list, not null or an error.
            Assert.Empty((await client.GetLessonReferencesAsync("lesson-8", CancellationToken.None)).DocumentIds);
        }

        [Fact]
        public async Task UnknownMethodIsAnsweredNotSupported()
        {
            using var engine = new Engine();
            (await engine.ConnectAsync()).Dispose();
            var pipe = new NamedPipeClientStream(".", ReferencePipe.NameFor(engine.Identity), PipeDirection.InOut, PipeOptions.Asynchronous);
            await pipe.ConnectAsync(2000);
            var channel = new PipeChannel(pipe);
            channel.Start();
            using var client = new ReferencePipeClient(channel);
            // The hello is sent first on the raw channel. The unknown method then goes out on the
            // same channel, so the server's own reply is what gets checked.
            Assert.Equal(1, (await client.HelloAsync(new HelloRequest { Client = "tests" }, CancellationToken.None)).ProtocolVersion);

            var error = await Assert.ThrowsAsync<ReferencePipeException>(() => channel.RequestAsync<RetryRequest, WorkResponse>("frobnicate", new RetryRequest(), CancellationToken.None));
            Assert.Equal("Not supported: frobnicate", error.Message);
        }

        [Fact]
        public async Task ServerErrorSurfacesAsReferencePipeException()
        {
            using var engine = new Engine();
            using var client = await engine.ConnectAsync();
            // With null as the second argument, the source is used without the document list that
            // CreateAsync loads. "d99-1" names a section the server does not have.
            var source = new LibraryReferenceSource(client, null);

            var error = await Assert.ThrowsAsync<ReferencePipeException>(() => source.GetSectionAsync("d99-1", CancellationToken.None));
            Assert.Contains("No section d99-1", error.Message);
        }

        [Fact]
        public async Task SearchOfALibraryThatWentAwayIsAWarning()
        {
            // The engine is not in a using block because it is disposed mid-test, after the client
            // has connected.
            var engine = new Engine();
            using var client = await engine.ConnectAsync();
            var source = new LibraryReferenceSource(client, null);
            engine.Dispose();

            // The lost server must come back as one warning with no hits instead of an exception.
            var result = await source.SearchAsync(new ReferenceQuery { Text = "torque" }, CancellationToken.None);
            Assert.Empty(result.Hits);
            Assert.StartsWith("The Reference Library could not be searched", Assert.Single(result.Warnings));
        }

        [Fact]
        public async Task ConnectIsFalseWhenNoLibraryRuns()
        {
            // A fresh random .mdb path gives an identity that no engine serves. The 300 passed to
            // ConnectAsync is the connect timeout.
            using var client = new ReferencePipeClient(ReferencePipe.MdbIdentity(Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".mdb")));
            Assert.False(await client.ConnectAsync(new HelloRequest(), 300, CancellationToken.None));
            Assert.False(client.IsConnected);
        }

        /// <summary>A second source of plain notes: two ranked hits and a keyword hit, without sections.</summary>
        private sealed class ListSource : IReferenceSource
        {
            public string Name => "Notes";
            public ReferenceSourceCapabilities Capabilities => ReferenceSourceCapabilities.Citations;
            public IReadOnlyList<ReferenceDocument> Documents { get; } = new[] { new ReferenceDocument { Id = "notes", Title = "Notes" } };

            /// <summary>
            /// The same three hits come back in this order for any query, so the merged order
            /// depends only on the library's ranking.
            /// </summary>
            public Task<ReferenceSearchResult> SearchAsync(ReferenceQuery query, CancellationToken token)
            {
                var result = new ReferenceSearchResult();
                result.Hits.Add(new ReferenceHit { Id = "notes-1", SectionPath = "notes 1" });
                result.Hits.Add(new ReferenceHit { Id = "notes-2", SectionPath = "notes 2" });
                result.Hits.Add(new ReferenceHit { Id = "notes-k", Kind = "keyword" });
                return Task.FromResult(result);
            }

            public Task<ReferenceSection> GetSectionAsync(string hitId, CancellationToken token) => throw new NotSupportedException();
            public Task<ReferencePageImage> GetPageImageAsync(string documentId, int page, CancellationToken token) => throw new NotSupportedException();
        }
    }
}
