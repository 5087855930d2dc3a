// Starts the AI stand-ins from the command line: AiStandIns openai|ollama [port]. Prints the base address and
// serves until Enter is pressed or the process is stopped.
using System;
using System.Threading;

namespace AiStandIns
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = args.Length > 1 && int.TryParse(args[1], out int p) ? p : 0;
            LoopbackServer server = args.Length > 0 && args[0] == "ollama" ? new OllamaStandIn(port) : args.Length > 0 && args[0] == "openai" ? new OpenAIStandIn(port) : null;
            if (server == null) { Console.Error.WriteLine("usage: AiStandIns openai|ollama [port]"); return 2; }
            Console.WriteLine(server is OpenAIStandIn openai ? openai.Endpoint.ToString() : server.BaseAddress.ToString());
            if (Console.IsInputRedirected) Thread.Sleep(Timeout.Infinite); else Console.ReadLine();
            server.Dispose();
            return 0;
        }
    }
}
