/*
 * Starts the reference library in engine mode as a separate dotnet process. It is bound to an
 * identity computed from a project.mdb path inside a new temporary root folder, and it is given
 * this process's id as its parent. Tests connect through ReferencePipeClient, write documents into
 * Root, and poll IndexedAsync until the engine reports them indexed. Dispose kills the process and
 * removes the folder and the pipe's socket file.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using Impression.References.Pipe;

namespace Impression.References.Tests
{
    /// <summary>The stand-in engine, started as Scribe starts it, for a project folder of its own.</summary>
    public sealed class Engine : IDisposable
    {
        private readonly Process _process;

        public Engine()
        {
            Root = Path.Combine(Path.GetTempPath(), "refs-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Root);
            Identity = ReferencePipe.MdbIdentity(Path.Combine(Root, "project.mdb"));
            // Redirecting stderr requires UseShellExecute to be false.
            var info = new ProcessStartInfo("dotnet") { UseShellExecute = false, RedirectStandardError = true };
            foreach (var arg in new[] { Path.Combine(AppContext.BaseDirectory, "Impression.ReferenceLibrary.dll"), "--engine", Identity, "--root", Root, "--parent", Environment.ProcessId.ToString() })
                info.ArgumentList.Add(arg);
            _process = Process.Start(info);
            // The empty handler plus BeginErrorReadLine keeps draining stderr, so the child cannot
            // stall on a full pipe. The text is discarded.
            _process.ErrorDataReceived += (s, e) => { };
            _process.BeginErrorReadLine();
        }

        public string Root { get; }
        public string Identity { get; }

        public string WriteText(string name, string text)
        {
            var path = Path.Combine(Root, name);
            File.WriteAllText(path, text);
            return path;
        }

        /// <summary>Connects as ReferenceLibraryConnection does, retrying while the engine opens its pipe.</summary>
        public async Task<ReferencePipeClient> ConnectAsync(Action<ReferencePipeClient> handlers = null)
        {
            // Up to 50 attempts, with a 200 ms pause after each failed one, while the engine
            // starts up.
            for (int i = 0; i < 50; i++)
            {
                var client = new ReferencePipeClient(Identity);
                // Handlers are attached to each new client before it connects, so they are in
                // place for the hello exchange.
                handlers?.Invoke(client);
                if (await client.ConnectAsync(new HelloRequest { Client = "tests" }, 400, CancellationToken.None)) return client;
                // A client that failed to connect is disposed, and a fresh one is made for the
                // next try.
                client.Dispose();
                await Task.Delay(200);
            }
            throw new TimeoutException("The engine did not open its pipe.");
        }

        /// <summary>Waits until every document the library holds is indexed.</summary>
        public static async Task<ImportStatusResponse> IndexedAsync(ReferencePipeClient client, int count)
        {
            // Up to 100 polls 100 ms apart. The count must match too, since All is true for an
            // empty or partly registered list.
            for (int i = 0; i < 100; i++)
            {
                var status = await client.GetImportStatusAsync(CancellationToken.None);
                if (status.Documents.Count == count && status.Documents.All(d => d.Stage == "indexed")) return status;
                await Task.Delay(100);
            }
            throw new TimeoutException("The documents were not indexed.");
        }

        public void Dispose()
        {
            // Kill throws InvalidOperationException if the process has already exited. WaitForExit
            // then allows up to 5 s. A failed folder delete (IOException) is ignored.
            try { _process.Kill(); _process.WaitForExit(5000); } catch (InvalidOperationException) { }
            try { Directory.Delete(Root, true); } catch (IOException) { }
            // A killed engine leaves its pipe's socket file behind on Linux.
            File.Delete(Path.Combine(Path.GetTempPath(), "CoreFxPipe_" + ReferencePipe.NameFor(Identity)));
        }
    }
}
