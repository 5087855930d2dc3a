/*
 * Checks that a PipeChannel cancelled during a large write ends up closed. A named-pipe server and
 * client are joined in the same process, and the channel is started over the client end. The
 * server end is used only to read a little of the frame.
 */
using System;
using System.IO.Pipes;
using System.Threading;
using System.Threading.Tasks;
using Impression.References.Pipe;
using Xunit;

namespace Impression.References.Tests
{
    public class PipeChannelTests
    {
        [Fact]
        public async Task CancellingALargeRequestWhileItIsWrittenClosesTheChannel()
        {
            // A new GUID, formatted "N" as 32 hex digits, gives each run its own pipe name.
            string name = "pipechannel-" + Guid.NewGuid().ToString("N");
            using var server = new NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
            var client = new NamedPipeClientStream(".", name, PipeDirection.InOut, PipeOptions.Asynchronous);
            await Task.WhenAll(server.WaitForConnectionAsync(), client.ConnectAsync(2000));
            using var channel = new PipeChannel(client);
            channel.Start();

            // The peer reads the first bytes only, so the 16 MB frame is still being written when the token is cancelled.
            using var cancel = new CancellationTokenSource();
            var request = new SaveDescriptionRequest { DocumentId = "d1", FigureId = "f1", Text = new string('a', 16 * 1024 * 1024) };
            Task sending = channel.RequestAsync<SaveDescriptionRequest, WorkResponse>(PipeMethods.SaveDescription, request, cancel.Token);
            // Waiting for four bytes makes sure writing has begun before Cancel is called.
            await server.ReadAsync(new byte[4], 0, 4);
            cancel.Cancel();
            await Assert.ThrowsAnyAsync<OperationCanceledException>(() => sending);

            Assert.False(channel.IsOpen);
        }
    }
}
