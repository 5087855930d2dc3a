// Stand-in for the licence/payment server (the *.php endpoints Scribe's PaymentApiClient posts to), on
// 127.0.0.1. It issues no licence keys, so every licence check, activation and transfer is refused. Orders
// can be started and stay pending.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace LicenseServer
{
    public sealed class LicenseStandIn : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly ConcurrentDictionary<string, JObject> _orders = new ConcurrentDictionary<string, JObject>(StringComparer.Ordinal);
        private readonly JArray _plans;

        /// <summary>Starts listening on 127.0.0.1 at the port given, or at a free one for 0.</summary>
        public LicenseStandIn(int port = 0)
        {
            Port = port > 0 ? port : FreePort();
            string plansPath = Path.Combine(AppContext.BaseDirectory, "plans.json");
            _plans = File.Exists(plansPath) ? JArray.Parse(File.ReadAllText(plansPath)) : new JArray();
            _listener.Prefixes.Add($"http://127.0.0.1:{Port}/");
            _listener.Start();
            _ = Task.Run(ServeAsync);
        }

        public int Port { get; }

        /// <summary>The base address to give PaymentApiClient.</summary>
        public string ApiBaseUrl => $"http://127.0.0.1:{Port}/api";

        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        private async Task ServeAsync()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = await _listener.GetContextAsync().ConfigureAwait(false); }
                catch (Exception) { return; }
                try { Handle(context); }
                catch (Exception ex) { Reply(context, 500, new JObject { ["message"] = ex.Message }); }
            }
        }

        private void Handle(HttpListenerContext context)
        {
            string endpoint = context.Request.Url.AbsolutePath.TrimEnd('/');
            endpoint = endpoint.Substring(endpoint.LastIndexOf('/') + 1);
            JObject body = ReadBody(context.Request);
            switch (endpoint)
            {
                case "start-payment.php": StartPayment(context, body); break;
                case "get-status.php": OrderStatus(context, body); break;
                case "checkout": Checkout(context); break;
                case "check-license.php":
                    Reply(context, 200, new JObject { ["valid"] = false, ["message"] = "License not found" });
                    break;
                case "activate-license.php":
                case "transfer-license.php":
                    Reply(context, 404, new JObject { ["success"] = false, ["message"] = "License not found" });
                    break;
                case "get-purchase-options.php":
                    Reply(context, 200, new JObject { ["success"] = true, ["options"] = _plans });
                    break;
                case "resend-license.php":
                    Reply(context, 200, new JObject { ["success"] = false, ["message"] = "No license is registered to " + ((string)body["email"] ?? "that email") + "." });
                    break;
                case "create-billing-portal-session.php":
                    Reply(context, 200, new JObject { ["success"] = false, ["message"] = "License not found" });
                    break;
                default:
                    Reply(context, 404, new JObject { ["message"] = "Unknown endpoint " + endpoint });
                    break;
            }
        }

        private void StartPayment(HttpListenerContext context, JObject body)
        {
            string orderId = (string)body["orderId"];
            string productCode = (string)body["productCode"];
            if (string.IsNullOrWhiteSpace(orderId) || !_plans.Any(p => (string)p["productCode"] == productCode))
            {
                Reply(context, 400, new JObject { ["error"] = "Unknown order or product." });
                return;
            }
            var order = new JObject { ["orderId"] = orderId, ["productCode"] = productCode, ["email"] = body["email"], ["status"] = "pending" };
            if (!_orders.TryAdd(orderId, order))
            {
                Reply(context, 409, new JObject { ["error"] = "Order " + orderId + " was already started." });
                return;
            }
            Reply(context, 200, new JObject
            {
                ["sessionId"] = Guid.NewGuid().ToString("N"),
                ["url"] = $"http://127.0.0.1:{Port}/api/checkout?order={Uri.EscapeDataString(orderId)}"
            });
        }

        private void OrderStatus(HttpListenerContext context, JObject body)
        {
            string orderId = (string)body["orderId"];
            if (orderId == null || !_orders.TryGetValue(orderId, out JObject order))
            {
                Reply(context, 404, new JObject { ["message"] = "Order not found" });
                return;
            }
            Reply(context, 200, new JObject { ["orderId"] = orderId, ["status"] = order["status"] });
        }

        // The page the payment window shows: it takes no payment.
        private void Checkout(HttpListenerContext context)
        {
            string orderId = context.Request.QueryString["order"] ?? string.Empty;
            string html = "<html><body><h1>Checkout</h1><p>Order " + WebUtility.HtmlEncode(orderId)
                + ": payments cannot be taken by this stand-in server. The order stays pending.</p></body></html>";
            byte[] bytes = Encoding.UTF8.GetBytes(html);
            context.Response.ContentType = "text/html; charset=utf-8";
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        private static JObject ReadBody(HttpListenerRequest request)
        {
            if (!request.HasEntityBody) return new JObject();
            using (var reader = new StreamReader(request.InputStream, request.ContentEncoding ?? Encoding.UTF8))
            {
                string text = reader.ReadToEnd();
                try { return JToken.Parse(text) as JObject ?? new JObject(); }
                catch (JsonException) { return new JObject(); }
            }
        }

        private static void Reply(HttpListenerContext context, int status, JObject body)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(body.ToString(Formatting.None));
            context.Response.StatusCode = status;
            context.Response.ContentType = "application/json";
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (ObjectDisposedException) { }
        }
    }

    public static class Program
    {
        /// <summary>LicenseServer [port]: serves until Ctrl+C.</summary>
        public static void Main(string[] args)
        {
            int port = args.Length > 0 && int.TryParse(args[0], out int p) ? p : 5087;
            using (var server = new LicenseStandIn(port))
            {
                Console.WriteLine("Licence/payment stand-in at " + server.ApiBaseUrl + " (refuses every licence).");
                var done = new ManualResetEventSlim();
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; done.Set(); };
                done.Wait();
            }
        }
    }
}
