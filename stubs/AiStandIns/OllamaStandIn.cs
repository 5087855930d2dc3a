// Stand-in for an Ollama server (the native /api/chat endpoint Ask Scribe calls), on 127.0.0.1. A request with
// a format schema gets JSON of that schema filled from the question; a plain request is answered from the
// references the prompt carries ("[id] Title" then its text): the one sharing most words with the question is
// quoted and cited.
using System;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AiStandIns
{
    public sealed class OllamaStandIn : LoopbackServer
    {
        public OllamaStandIn(int port = 0) : base(port) { }

        protected override void Handle(HttpListenerContext context, string path, byte[] body)
        {
            if (path != "/api/chat") { Json(context, 404, new JObject { ["error"] = "unknown endpoint " + path }); return; }
            var request = ParseJson(body);
            var user = ((JArray)request["messages"] ?? new JArray()).LastOrDefault(m => (string)m["role"] == "user");
            string prompt = (string)user?["content"] ?? "";
            string answer = request["format"] is JObject schema ? OpenAIStandIn.Answer(prompt, schema) : FromReferences(prompt);
            Json(context, 200, new JObject
            {
                ["model"] = request["model"], ["created_at"] = DateTime.UtcNow.ToString("o"),
                ["message"] = new JObject { ["role"] = "assistant", ["content"] = answer },
                ["done"] = true, ["done_reason"] = "stop"
            });
        }

        private static string FromReferences(string prompt)
        {
            string question = OpenAIStandIn.Instructions(prompt);
            var words = Regex.Matches(question.ToLowerInvariant(), "[a-z0-9]{3,}").Select(m => m.Value).ToHashSet();
            var best = Regex.Matches(prompt, @"^\[(?<id>[^\]\r\n]+)\] (?<title>[^\r\n]+)\r?\n(?<text>.+?)(?=\r?\n\r?\n|\z)", RegexOptions.Multiline | RegexOptions.Singleline)
                .Select(m => (Id: m.Groups["id"].Value, Title: m.Groups["title"].Value.Trim(), Text: m.Groups["text"].Value.Trim()))
                .OrderByDescending(r => Regex.Matches(r.Text.ToLowerInvariant(), "[a-z0-9]{3,}").Count(w => words.Contains(w.Value)))
                .FirstOrDefault();
            if (best.Id == null) return "The supplied references do not answer: " + question;
            string excerpt = best.Text.Length > 400 ? best.Text.Substring(0, 400) + "..." : best.Text;
            return best.Title + ": " + excerpt + " [" + best.Id + "]";
        }
    }
}
