// Stand-in plumbing for the AI servers (OpenAI API, Ollama): an HTTP listener on 127.0.0.1 that hands each
// request's path and JSON (or multipart) body to the server class and writes its answer.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AiStandIns
{
    public abstract class LoopbackServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();

        /// <summary>Listens on 127.0.0.1 at the port given, or at a free one for 0.</summary>
        protected LoopbackServer(int port)
        {
            if (port <= 0)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
            }
            Port = port;
            // Serves plain HTTP on the loopback address only, whereas the OpenAI API is reached
            // over HTTPS.
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            Task.Run(AcceptAsync);
        }

        public int Port { get; }

        /// <summary>http://127.0.0.1:port/</summary>
        public Uri BaseAddress => new Uri("http://127.0.0.1:" + Port + "/");

        protected abstract void Handle(HttpListenerContext context, string path, byte[] body);

        private async Task AcceptAsync()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await _listener.GetContextAsync().ConfigureAwait(false); }
                catch (Exception) { return; }
                _ = Task.Run(() =>
                {
                    try
                    {
                        using var buffer = new MemoryStream();
                        context.Request.InputStream.CopyTo(buffer);
                        Handle(context, context.Request.Url.AbsolutePath.TrimEnd('/'), buffer.ToArray());
                    }
                    catch (Exception ex)
                    {
                        try { Json(context, 500, new JObject { ["error"] = new JObject { ["message"] = ex.Message, ["type"] = "server_error" } }); } catch (Exception) { }
                    }
                });
            }
        }

        protected static JObject ParseJson(byte[] body) => body.Length == 0 ? new JObject() : JObject.Parse(Encoding.UTF8.GetString(body));

        protected static void Json(HttpListenerContext context, int status, JToken answer) => Bytes(context, status, "application/json", Encoding.UTF8.GetBytes(answer.ToString(Formatting.None)));

        protected static void Bytes(HttpListenerContext context, int status, string contentType, byte[] data)
        {
            context.Response.StatusCode = status;
            context.Response.ContentType = contentType;
            context.Response.ContentLength64 = data.Length;
            context.Response.OutputStream.Write(data, 0, data.Length);
            context.Response.OutputStream.Close();
        }

        /// <summary>Writes server-sent events ("event:" and "data:" lines).</summary>
        protected static void Events(HttpListenerContext context, params (string Name, JToken Data)[] events)
        {
            var text = new StringBuilder();
            foreach (var e in events)
                text.Append("event: ").Append(e.Name).Append('\n').Append("data: ").Append(e.Data.ToString(Formatting.None)).Append("\n\n");
            Bytes(context, 200, "text/event-stream", Encoding.UTF8.GetBytes(text.ToString()));
        }

        public void Dispose()
        {
            try { _listener.Stop(); } catch (ObjectDisposedException) { }
            _listener.Close();
        }
    }
}
