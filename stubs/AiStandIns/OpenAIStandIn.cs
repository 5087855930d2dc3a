// Stand-in for the OpenAI API (api.openai.com/v1), on 127.0.0.1: responses (plain and streamed), chat
// completions, image generations, speech, transcriptions, embeddings and the model list. Every answer is made
// from the request itself: text from the prompt's own words, JSON filled from the request's schema or from the
// document and template the prompt carries, images coloured by their prompt, speech that carries its text so
// that a transcription gives it back, embeddings hashed from the words.
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AiStandIns
{
    public sealed class OpenAIStandIn : LoopbackServer
    {
        private static readonly string[] Models = { "gpt-5", "gpt-5-mini", "gpt-4o", "gpt-4o-mini", "gpt-image-1", "whisper-1", "gpt-4o-mini-tts", "text-embedding-3-large" };

        public OpenAIStandIn(int port = 0) : base(port) { }

        /// <summary>The endpoint to give OpenAIClientOptions.Endpoint: http://127.0.0.1:port/v1</summary>
        public Uri Endpoint => new Uri(BaseAddress, "v1");

        protected override void Handle(HttpListenerContext context, string path, byte[] body)
        {
            // No Authorization header is read, so any key or none is accepted, whereas the OpenAI
            // API answers 401 without a valid key.
            switch (path)
            {
                case "/v1/responses": Responses(context, ParseJson(body)); break;
                case "/v1/chat/completions": Chat(context, ParseJson(body)); break;
                case "/v1/images/generations": Images(context, ParseJson(body)); break;
                // The uploaded image and mask are dropped and only the text fields reach Images.
                // The result is a fresh single-colour picture, not an edit of the input as the
                // real endpoint makes.
                case "/v1/images/edits": Images(context, new JObject(Multipart(context.Request.ContentType, body).Where(f => f.Key != "image" && f.Key != "image[]" && f.Key != "mask").Select(f => new JProperty(f.Key, Encoding.UTF8.GetString(f.Value))))); break;
                case "/v1/audio/speech": Speech(context, ParseJson(body)); break;
                case "/v1/audio/transcriptions": Transcription(context, context.Request.ContentType, body); break;
                case "/v1/embeddings": Embeddings(context, ParseJson(body)); break;
                // A fixed list with one creation time for every model, where the real endpoint
                // lists the models the key may use.
                case "/v1/models": Json(context, 200, new JObject { ["object"] = "list", ["data"] = new JArray(Models.Select(m => new JObject { ["id"] = m, ["object"] = "model", ["created"] = 1700000000, ["owned_by"] = "stand-in" })) }); break;
                default: Json(context, 404, new JObject { ["error"] = new JObject { ["message"] = "Unknown endpoint " + path, ["type"] = "invalid_request_error" } }); break;
            }
        }

        // ---- text ----

        private static void Responses(HttpListenerContext context, JObject request)
        {
            // Only user messages and function outputs feed the answer. The instructions are not
            // used, and previous_response_id is only echoed back, so no earlier turn is recalled
            // as the real API would.
            string user = string.Join("\n\n", InputTexts(request["input"]));
            var format = request["text"]?["format"];
            string text = Answer(user, (string)format?["type"] == "json_schema" ? format["schema"] as JObject : null);
            string id = "resp_" + Guid.NewGuid().ToString("N");
            var message = new JObject
            {
                ["type"] = "message", ["id"] = "msg_" + Guid.NewGuid().ToString("N"), ["status"] = "completed", ["role"] = "assistant",
                ["content"] = new JArray(new JObject { ["type"] = "output_text", ["text"] = text, ["annotations"] = new JArray() })
            };
            var response = new JObject
            {
                ["id"] = id, ["object"] = "response", ["created_at"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["status"] = "completed",
                ["model"] = request["model"], ["output"] = new JArray(message), ["parallel_tool_calls"] = true, ["tool_choice"] = "auto", ["tools"] = new JArray(),
                ["previous_response_id"] = request["previous_response_id"], ["instructions"] = request["instructions"],
                ["usage"] = new JObject
                {
                    ["input_tokens"] = Tokens(user), ["input_tokens_details"] = new JObject { ["cached_tokens"] = 0 },
                    ["output_tokens"] = Tokens(text), ["output_tokens_details"] = new JObject { ["reasoning_tokens"] = 0 },
                    ["total_tokens"] = Tokens(user) + Tokens(text)
                }
            };
            if ((bool?)request["stream"] != true) { Json(context, 200, response); return; }
            var created = (JObject)response.DeepClone();
            created["status"] = "in_progress";
            created["output"] = new JArray();
            // The whole text goes out in a single delta event. The item, content-part and done
            // events that the real stream sends between created and completed are not written.
            Events(context,
                ("response.created", new JObject { ["type"] = "response.created", ["sequence_number"] = 0, ["response"] = created }),
                ("response.output_text.delta", new JObject { ["type"] = "response.output_text.delta", ["sequence_number"] = 1, ["item_id"] = message["id"], ["output_index"] = 0, ["content_index"] = 0, ["delta"] = text }),
                ("response.completed", new JObject { ["type"] = "response.completed", ["sequence_number"] = 2, ["response"] = response }));
        }

        private static void Chat(HttpListenerContext context, JObject request)
        {
            string user = string.Join("\n\n", ((JArray)request["messages"] ?? new JArray()).Where(m => (string)m["role"] != "system" && (string)m["role"] != "developer").SelectMany(m => ContentTexts(m["content"])));
            var format = request["response_format"];
            string text = Answer(user, (string)format?["type"] == "json_schema" ? format["json_schema"]?["schema"] as JObject : null);
            string id = "chatcmpl-" + Guid.NewGuid().ToString("N");
            long created = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            if ((bool?)request["stream"] != true)
            {
                Json(context, 200, new JObject
                {
                    ["id"] = id, ["object"] = "chat.completion", ["created"] = created, ["model"] = request["model"],
                    ["choices"] = new JArray(new JObject { ["index"] = 0, ["finish_reason"] = "stop", ["message"] = new JObject { ["role"] = "assistant", ["content"] = text } }),
                    ["usage"] = new JObject { ["prompt_tokens"] = Tokens(user), ["completion_tokens"] = Tokens(text), ["total_tokens"] = Tokens(user) + Tokens(text) }
                });
                return;
            }
            JObject Chunk(JObject delta, string finish) => new JObject { ["id"] = id, ["object"] = "chat.completion.chunk", ["created"] = created, ["model"] = request["model"], ["choices"] = new JArray(new JObject { ["index"] = 0, ["delta"] = delta, ["finish_reason"] = finish }) };
            var stream = new StringBuilder();
            // The whole answer arrives in one chunk together with the role, where the real API
            // streams the content in many small deltas.
            foreach (var e in new[] { Chunk(new JObject { ["role"] = "assistant", ["content"] = text }, null), Chunk(new JObject(), "stop") })
                stream.Append("data: ").Append(e.ToString(Formatting.None)).Append("\n\n");
            Bytes(context, 200, "text/event-stream", Encoding.UTF8.GetBytes(stream.Append("data: [DONE]\n\n").ToString()));
        }

        private static IEnumerable<string> InputTexts(JToken input)
        {
            if (input == null) yield break;
            if (input.Type == JTokenType.String) { yield return (string)input; yield break; }
            foreach (var item in input)
            {
                string type = (string)item["type"] ?? "message";
                if (type == "message" && (string)item["role"] != "system" && (string)item["role"] != "developer")
                    foreach (var text in ContentTexts(item["content"])) yield return text;
                else if (type == "function_call_output") yield return (string)item["output"];
            }
        }

        private static IEnumerable<string> ContentTexts(JToken content)
        {
            if (content == null) yield break;
            if (content.Type == JTokenType.String) { yield return (string)content; yield break; }
            foreach (var part in content)
                if ((string)part["text"] != null) yield return (string)part["text"];
        }

        /// <summary>
        /// A rough count of one token per four characters, at least 1, where the real API counts
        /// with the model's tokenizer. For example, "hello world" (11 characters) gives 2.
        /// </summary>
        private static int Tokens(string text) => Math.Max(1, (text ?? "").Length / 4);

        /// <summary>
        /// The answer to a prompt: JSON of the requested schema; else the working document the prompt carries
        /// ("--- start X --- ... --- end X ---") with the template's new entries for its instructions; else the
        /// prompt's own request read back.
        /// </summary>
        public static string Answer(string prompt, JObject schema)
        {
            if (schema != null) return FromSchema(schema, schema, prompt, 0).ToString(Formatting.None);
            var document = Regex.Match(prompt, @"--- start (?<name>[^\r\n]+?) ---\s*(?<json>\{.*?\})\s*--- end \k<name> ---", RegexOptions.Singleline);
            if (document.Success)
            {
                try { return Fill(JObject.Parse(document.Groups["json"].Value), prompt).ToString(Formatting.Indented); }
                catch (JsonException) { }
            }
            string request = Instructions(prompt);
            return "Here is what you asked for: " + (request.Length > 600 ? request.Substring(0, 600) + "..." : request);
        }

        // The author's own words: the text after the last "User instructions:" or "Question:" heading, else the last paragraph.
        internal static string Instructions(string prompt)
        {
            var heading = Regex.Matches(prompt ?? "", @"(?im)^#*\s*(?:user instructions|question):?[ \t]*$").Cast<Match>().LastOrDefault();
            string text = heading != null ? prompt.Substring(heading.Index + heading.Length) : (prompt ?? "").Split(new[] { "\n\n" }, StringSplitOptions.RemoveEmptyEntries).LastOrDefault() ?? "";
            return text.Trim();
        }

        /// <summary>
        /// Fills a schema with fixed choices rather than generated content: the const, the first
        /// enum value or alternative, the minimum for numbers (0 if none), true for booleans, and
        /// minItems copies for arrays. Strings get the prompt's instruction text, cut to maxLength
        /// or 2000 characters.
        /// </summary>
        private static JToken FromSchema(JToken schema, JObject root, string prompt, int depth)
        {
            if (schema is JObject s && s["$ref"] != null)
                schema = root.SelectToken(((string)s["$ref"]).TrimStart('#').Replace("/", ".").TrimStart('.').Replace("$defs", "['$defs']"));
            if (!(schema is JObject node) || depth > 12) return JValue.CreateNull();
            if (node["const"] != null) return node["const"].DeepClone();
            if (node["enum"] is JArray choices && choices.Count > 0) return choices[0].DeepClone();
            var alternatives = (node["anyOf"] ?? node["oneOf"]) as JArray;
            if (alternatives != null && alternatives.Count > 0) return FromSchema(alternatives[0], root, prompt, depth + 1);
            var type = node["type"] is JArray types ? (string)types.FirstOrDefault(t => (string)t != "null") : (string)node["type"];
            switch (type ?? (node["properties"] != null ? "object" : "string"))
            {
                case "object":
                    var result = new JObject();
                    foreach (var property in (node["properties"] as JObject)?.Properties() ?? Enumerable.Empty<JProperty>())
                        result[property.Name] = FromSchema(property.Value, root, prompt, depth + 1);
                    return result;
                case "array":
                    var array = new JArray();
                    for (int n = 0; n < ((int?)node["minItems"] ?? 0); n++) array.Add(FromSchema(node["items"], root, prompt, depth + 1));
                    return array;
                case "integer": return (long)((double?)node["minimum"] ?? 0);
                case "number": return (double?)node["minimum"] ?? 0;
                case "boolean": return true;
                default:
                    string text = Instructions(prompt);
                    int max = (int?)node["maxLength"] ?? 2000;
                    return text.Length > max ? text.Substring(0, max) : text;
            }
        }

        /// <summary>
        /// Adds to a document with a "storyboards" list one entry per instruction line, each a copy of the
        /// prompt's template ("... TEMPLATE:" then a JSON object) with its "{enter x here}" placeholders filled, and
        /// puts each into the document's default map.
        /// </summary>
        private static JObject Fill(JObject document, string prompt)
        {
            var templateMatch = Regex.Match(prompt, @"TEMPLATE:\s*(\{.*?\n\})", RegexOptions.Singleline);
            if (!(document["storyboards"] is JArray storyboards) || !templateMatch.Success) return document;
            var template = JObject.Parse(templateMatch.Groups[1].Value);
            var types = Regex.Matches(prompt, @"- sbType: (?<type>\S+)\s*\n\s*category: (?<category>\S+)").Cast<Match>().Select(m => (Type: m.Groups["type"].Value, Category: m.Groups["category"].Value)).ToList();
            var kind = types.FirstOrDefault(t => t.Type != "container");
            if (kind.Type == null) kind = types.FirstOrDefault();
            var map = DefaultMapItems(document);
            var lines = Instructions(prompt).Split('\n').Select(l => l.Trim().TrimStart('-', '*', ' ')).Where(l => l.Length > 0).ToList();
            foreach (var line in lines)
            {
                int number = storyboards.Count + 1;
                string sbid = Guid.NewGuid().ToString();
                var storyboard = (JObject)template.DeepClone();
                foreach (var property in storyboard.Properties().ToList())
                {
                    var placeholder = Regex.Match((string)(property.Value as JValue) ?? "", @"^\{enter (\w+) here\}$");
                    if (!placeholder.Success) continue;
                    switch (placeholder.Groups[1].Value)
                    {
                        case "sbid": property.Value = sbid; break;
                        case "shortid": property.Value = number; break;
                        case "title": property.Value = line.Length > 80 ? line.Substring(0, 80) : line; break;
                        case "identifier": property.Value = "SB" + number.ToString("00000"); break;
                        case "type": property.Value = kind.Type ?? "container"; break;
                        case "category": property.Value = kind.Category ?? "container"; break;
                        default: property.Value = line; break;
                    }
                }
                storyboards.Add(storyboard);
                map.Add(new JObject { ["sbid"] = sbid });
            }
            return document;
        }

        private static JArray DefaultMapItems(JObject document)
        {
            if (!(document["maps"] is JObject maps)) document["maps"] = maps = new JObject { ["default"] = "" };
            if (!(maps["maps"] is JArray list)) maps["maps"] = list = new JArray();
            var map = list.OfType<JObject>().FirstOrDefault(m => (string)m["name"] == ((string)maps["default"] ?? "")) ?? list.OfType<JObject>().FirstOrDefault();
            if (map == null) list.Add(map = new JObject { ["name"] = (string)maps["default"] ?? "" });
            if (!(map["items"] is JArray items)) map["items"] = items = new JArray();
            return items;
        }

        // ---- images ----

        private static void Images(HttpListenerContext context, JObject request)
        {
            string prompt = (string)request["prompt"] ?? "";
            var size = Regex.Match((string)request["size"] ?? "", @"^(\d+)x(\d+)$");
            int width = size.Success ? int.Parse(size.Groups[1].Value) : 1024, height = size.Success ? int.Parse(size.Groups[2].Value) : 1024;
            int count = Math.Max(1, int.TryParse((string)request["n"], out int n) ? n : 1);
            var data = new JArray();
            // Each image is one flat colour hashed from the prompt and its index, and
            // revised_prompt is the prompt unchanged.
            for (int i = 0; i < count; i++) data.Add(new JObject { ["b64_json"] = Convert.ToBase64String(Png(width, height, prompt + "#" + i)), ["revised_prompt"] = prompt });
            Json(context, 200, new JObject { ["created"] = DateTimeOffset.UtcNow.ToUnixTimeSeconds(), ["data"] = data });
        }

        /// <summary>A PNG of one colour, worked out from the prompt's words.</summary>
        private static byte[] Png(int width, int height, string prompt)
        {
            uint hash = 2166136261;
            foreach (char c in prompt) hash = (hash ^ c) * 16777619;
            byte r = (byte)hash, g = (byte)(hash >> 8), b = (byte)(hash >> 16);
            var raw = new byte[(width * 3 + 1) * height];
            for (int y = 0; y < height; y++)
                for (int x = 0; x < width; x++) { int i = y * (width * 3 + 1) + 1 + x * 3; raw[i] = r; raw[i + 1] = g; raw[i + 2] = b; }
            using var png = new MemoryStream();
            png.Write(new byte[] { 0x89, 0x50, 0x4E, 0x47, 0x0D, 0x0A, 0x1A, 0x0A });
            var header = new byte[13];
            WriteBig(header, 0, (uint)width); WriteBig(header, 4, (uint)height); header[8] = 8; header[9] = 2;
            Chunk(png, "IHDR", header);
            using (var compressed = new MemoryStream())
            {
                using (var z = new ZLibStream(compressed, CompressionLevel.Fastest, true)) z.Write(raw);
                Chunk(png, "IDAT", compressed.ToArray());
            }
            Chunk(png, "IEND", Array.Empty<byte>());
            return png.ToArray();
        }

        private static void WriteBig(byte[] target, int offset, uint value) { target[offset] = (byte)(value >> 24); target[offset + 1] = (byte)(value >> 16); target[offset + 2] = (byte)(value >> 8); target[offset + 3] = (byte)value; }

        private static void Chunk(Stream png, string type, byte[] data)
        {
            var head = new byte[8];
            WriteBig(head, 0, (uint)data.Length);
            Encoding.ASCII.GetBytes(type, 0, 4, head, 4);
            png.Write(head);
            png.Write(data);
            var crc = new byte[4];
            uint sum = 0xFFFFFFFF;
            foreach (byte value in head.Skip(4).Concat(data))
            {
                sum ^= value;
                for (int bit = 0; bit < 8; bit++) sum = (sum & 1) != 0 ? 0xEDB88320 ^ (sum >> 1) : sum >> 1;
            }
            WriteBig(crc, 0, ~sum);
            png.Write(crc);
        }

        // ---- audio ----

        private const int SampleRate = 16000;

        /// <summary>Speech as a silent 16 kHz WAV, 60 ms a character, that carries its text in an INFO comment.</summary>
        private static void Speech(HttpListenerContext context, JObject request)
        {
            // The voice and response_format fields are ignored. The answer is always a silent
            // 16-bit mono WAV of at least one second, while the real endpoint returns spoken
            // audio, MP3 by default.
            string text = (string)request["input"] ?? "";
            int samples = Math.Max(SampleRate, text.Length * SampleRate * 60 / 1000);
            var comment = Encoding.UTF8.GetBytes(text + "\0");
            if (comment.Length % 2 == 1) comment = comment.Concat(new byte[1]).ToArray();
            using var wav = new MemoryStream();
            using (var w = new BinaryWriter(wav, Encoding.ASCII, true))
            {
                int info = 4 + 8 + comment.Length;
                w.Write(Encoding.ASCII.GetBytes("RIFF")); w.Write(4 + 24 + 8 + info + 8 + samples * 2); w.Write(Encoding.ASCII.GetBytes("WAVE"));
                w.Write(Encoding.ASCII.GetBytes("fmt ")); w.Write(16); w.Write((short)1); w.Write((short)1); w.Write(SampleRate); w.Write(SampleRate * 2); w.Write((short)2); w.Write((short)16);
                w.Write(Encoding.ASCII.GetBytes("LIST")); w.Write(info); w.Write(Encoding.ASCII.GetBytes("INFO")); w.Write(Encoding.ASCII.GetBytes("ICMT")); w.Write(comment.Length); w.Write(comment);
                w.Write(Encoding.ASCII.GetBytes("data")); w.Write(samples * 2); w.Write(new byte[samples * 2]);
            }
            Bytes(context, 200, "audio/wav", wav.ToArray());
        }

        /// <summary>Gives back the text a speech answer carries, timed over the audio's length, as WebVTT, SRT, text or JSON.</summary>
        private static void Transcription(HttpListenerContext context, string contentType, byte[] body)
        {
            // The text is taken from the WAV's ICMT comment rather than recognised from sound.
            // Only audio made by Speech yields words; any other file gives empty text.
            var fields = Multipart(contentType, body);
            fields.TryGetValue("file", out byte[] audio);
            string format = fields.TryGetValue("response_format", out byte[] f) ? Encoding.UTF8.GetString(f).Trim() : "json";
            (string text, double seconds) = ReadWav(audio ?? Array.Empty<byte>());
            var sentences = Regex.Split(text, @"(?<=[.!?])\s+").Where(s => s.Trim().Length > 0).ToList();
            double total = Math.Max(1, sentences.Sum(s => s.Length)), start = 0;
            var vtt = new StringBuilder("WEBVTT\n\n");
            var srt = new StringBuilder();
            int index = 1;
            foreach (var sentence in sentences)
            {
                double end = start + seconds * sentence.Length / total;
                vtt.Append(Time(start, '.')).Append(" --> ").Append(Time(end, '.')).Append('\n').Append(sentence.Trim()).Append("\n\n");
                srt.Append(index++).Append('\n').Append(Time(start, ',')).Append(" --> ").Append(Time(end, ',')).Append('\n').Append(sentence.Trim()).Append("\n\n");
                start = end;
            }
            switch (format)
            {
                case "vtt": Bytes(context, 200, "text/vtt", Encoding.UTF8.GetBytes(vtt.ToString())); break;
                case "srt": Bytes(context, 200, "text/plain", Encoding.UTF8.GetBytes(srt.ToString())); break;
                case "text": Bytes(context, 200, "text/plain", Encoding.UTF8.GetBytes(text)); break;
                default: Json(context, 200, new JObject { ["text"] = text, ["duration"] = seconds, ["language"] = "english" }); break;
            }
        }

        private static string Time(double seconds, char separator) => TimeSpan.FromSeconds(seconds).ToString(@"hh\:mm\:ss") + separator + TimeSpan.FromSeconds(seconds).Milliseconds.ToString("000");

        private static (string Text, double Seconds) ReadWav(byte[] wav)
        {
            string text = "";
            double seconds = 0;
            int byteRate = SampleRate * 2;
            for (int at = 12; at + 8 <= wav.Length;)
            {
                string id = Encoding.ASCII.GetString(wav, at, 4);
                int size = BitConverter.ToInt32(wav, at + 4);
                if (id == "fmt " && size >= 12) byteRate = BitConverter.ToInt32(wav, at + 16);
                if (id == "ICMT") text = Encoding.UTF8.GetString(wav, at + 8, Math.Min(size, wav.Length - at - 8)).TrimEnd('\0');
                if (id == "data") seconds = (double)size / Math.Max(1, byteRate);
                at += id == "LIST" ? 12 : 8 + size + (size % 2);
            }
            return (text, seconds);
        }

        private static Dictionary<string, byte[]> Multipart(string contentType, byte[] body)
        {
            var fields = new Dictionary<string, byte[]>();
            var boundary = Regex.Match(contentType ?? "", "boundary=\"?([^\";]+)\"?");
            if (!boundary.Success) return fields;
            byte[] marker = Encoding.ASCII.GetBytes("--" + boundary.Groups[1].Value);
            var positions = new List<int>();
            for (int i = body.AsSpan().IndexOf(marker); i >= 0;)
            {
                positions.Add(i);
                int next = body.AsSpan(i + marker.Length).IndexOf(marker);
                i = next < 0 ? -1 : i + marker.Length + next;
            }
            for (int p = 0; p + 1 < positions.Count; p++)
            {
                int start = positions[p] + marker.Length + 2, end = positions[p + 1] - 2;
                int split = body.AsSpan(start, end - start).IndexOf(Encoding.ASCII.GetBytes("\r\n\r\n"));
                if (split < 0) continue;
                string headers = Encoding.UTF8.GetString(body, start, split);
                var name = Regex.Match(headers, "name=\"?([^\";\r\n]+)\"?");
                if (name.Success) fields[name.Groups[1].Value] = body.AsSpan(start + split + 4, end - start - split - 4).ToArray();
            }
            return fields;
        }

        // ---- embeddings ----

        private static void Embeddings(HttpListenerContext context, JObject request)
        {
            var inputs = request["input"] is JArray list ? list.Select(t => (string)t).ToList() : new List<string> { (string)request["input"] ?? "" };
            // Defaults to 256 dimensions whatever the model, where text-embedding-3-large gives
            // 3072 when none are asked for.
            int dimensions = (int?)request["dimensions"] ?? 256;
            bool base64 = (string)request["encoding_format"] == "base64";
            var data = new JArray();
            for (int n = 0; n < inputs.Count; n++)
            {
                float[] vector = Embed(inputs[n], dimensions);
                JToken embedding = base64 ? (JToken)Convert.ToBase64String(vector.SelectMany(BitConverter.GetBytes).ToArray()) : new JArray(vector);
                data.Add(new JObject { ["object"] = "embedding", ["index"] = n, ["embedding"] = embedding });
            }
            int tokens = inputs.Sum(Tokens);
            Json(context, 200, new JObject { ["object"] = "list", ["data"] = data, ["model"] = request["model"], ["usage"] = new JObject { ["prompt_tokens"] = tokens, ["total_tokens"] = tokens } });
        }

        /// <summary>Words hashed into the vector's dimensions and the vector made unit length, so texts sharing words lie close.</summary>
        private static float[] Embed(string text, int dimensions)
        {
            var vector = new float[dimensions];
            foreach (Match word in Regex.Matches((text ?? "").ToLowerInvariant(), "[a-z0-9]+"))
            {
                uint hash = 2166136261;
                foreach (char c in word.Value) hash = (hash ^ c) * 16777619;
                vector[hash % (uint)dimensions] += (hash & 0x80000000) == 0 ? 1 : -1;
            }
            double length = Math.Sqrt(vector.Sum(v => (double)v * v));
            if (length > 0) for (int i = 0; i < dimensions; i++) vector[i] = (float)(vector[i] / length);
            return vector;
        }
    }
}
