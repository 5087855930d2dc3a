/*
 * Records AI assistant runs as JSON Lines while the diagnostics setting is on. BeginRun creates an
 * AiRun and stores it in an AsyncLocal. CreateResponseLoggedAsync, called later in the same async
 * flow, then finds that run through Current and adds a model_call or model_call_failed entry
 * without being handed the run. AiRun keeps running token, call and tool totals. Each event goes
 * through AiRun.Write, which stamps the time, run id and event name, and then through WriteLine,
 * which appends under a process-wide lock. Disposing the run writes one run_end summary.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using global::OpenAI.Responses;
using ImpressionScribe.Properties;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    // A Settings-gated diagnostics log for AI assistant runs, written as one
    // JSON line per event into a daily file per assistant.
    // Nothing here makes a network call.
    internal static class AiDiagnosticsLog
    {
        /// <summary>
        /// Cap on logged free text; Truncate keeps this many characters and appends the original
        /// length.
        /// </summary>
        private const int MaxTextLength = 4000;
        /// <summary>
        /// Serialises directory creation and appends across threads, so concurrent entries from
        /// this process do not interleave within a file.
        /// </summary>
        private static readonly object Gate = new object();
        /// <summary>
        /// Flows into async work started after BeginRun in the same logical flow, so each
        /// concurrent run sees its own AiRun.
        /// </summary>
        private static readonly AsyncLocal<AiRun> CurrentRun = new AsyncLocal<AiRun>();

        /// <summary>
        /// Read on every WriteLine, so a toggle takes effect from the next entry; the setter
        /// persists the choice immediately.
        /// </summary>
        public static bool Enabled
        {
            get { return Settings.Default.AI_DiagnosticsLog; }
            set
            {
                Settings.Default.AI_DiagnosticsLog = value;
                Settings.Default.Save();
            }
        }

        // A subfolder of the shared log folder.
        public static string Folder
        {
            get { return Path.Combine(Logger.GetLogFolder(), "AI Diagnostics"); }
        }

        /// <summary>
        /// Null when no run has begun in this async flow; callers use ?. so that logging is then
        /// skipped.
        /// </summary>
        public static AiRun Current { get { return CurrentRun.Value; } }

        /// <summary>
        /// Registers the run as Current before writing run_start, so the start entry and all later
        /// model calls share its Id. A null storyboardType or reasoning is left out of the entry,
        /// because Write drops null values.
        /// </summary>
        public static AiRun BeginRun(string assistant, string request, string model, string reasoning, string storyboardType = null)
        {
            var run = new AiRun(assistant, model);
            CurrentRun.Value = run;
            run.Write("run_start", new Dictionary<string, object>
            {
                ["storyboardType"] = storyboardType,
                ["model"] = model,
                ["reasoning"] = reasoning,
                ["request"] = Truncate(request)
            });
            return run;
        }

        /// <summary>
        /// On success, records usage through Current. Any failure except cancellation logs
        /// model_call_failed and is rethrown unchanged, so a user cancel propagates without a
        /// failure entry. CallerMemberName fills stage with the calling method's name.
        /// </summary>
        public static async Task<OpenAIResponse> CreateResponseLoggedAsync(
            this OpenAIResponseClient client,
            IEnumerable<ResponseItem> input,
            ResponseCreationOptions options,
            CancellationToken token,
            [System.Runtime.CompilerServices.CallerMemberName] string stage = null)
        {
            var sw = Stopwatch.StartNew();
            try
            {
                var response = (OpenAIResponse)await client.CreateResponseAsync(input, options, token);
                Current?.RecordResponse(stage, response, options, sw.ElapsedMilliseconds);
                return response;
            }
            catch(Exception ex) when(!(ex is OperationCanceledException))
            {
                Current?.Write("model_call_failed", new Dictionary<string, object>
                {
                    ["stage"] = stage,
                    ["ms"] = sw.ElapsedMilliseconds,
                    ["error"] = Truncate(ex.Message)
                });
                throw;
            }
        }

        /// <summary>
        /// Example: a 5000-character string becomes its first 4000 characters followed by "…[5000
        /// chars]"; null, empty and strings up to 4000 characters are returned as they are.
        /// </summary>
        internal static string Truncate(string text)
        {
            if(string.IsNullOrEmpty(text) || text.Length <= MaxTextLength) return text;
            return text.Substring(0, MaxTextLength) + $"…[{text.Length} chars]";
        }

        // Appends one entry to the assistant's log file for the current day.
        internal static void WriteLine(string assistant, Dictionary<string, object> entry)
        {
            // Checked before any path or serialisation work, so disabled diagnostics cost no disk
            // I/O.
            if(!Enabled) return;
            try
            {
                var dir = Path.Combine(Folder, assistant);
                // Uses the local date, so each assistant subfolder gets a new file at local
                // midnight.
                var path = Path.Combine(dir, DateTime.Now.ToString("yyyy-MM-dd") + ".jsonl");
                // Serialised outside the lock, which keeps the locked section to file operations
                // only.
                var json = JsonSerializer.Serialize(entry);
                lock(Gate)
                {
                    Directory.CreateDirectory(dir);
                    File.AppendAllText(path, json + Environment.NewLine);
                }
            }
            catch(Exception) { /* diagnostics must never affect flow */ }
        }
    }

    // One line per lifecycle event, grouped by Id; summarised into run_end on
    // dispose.
    internal sealed class AiRun : IDisposable
    {
        /// <summary>
        /// Subfolder name under Folder; a blank assistant name falls back to "Other".
        /// </summary>
        private readonly string _assistant;
        private readonly Stopwatch _clock = Stopwatch.StartNew();
        /// <summary>
        /// Per-tool call counts, emitted as the toolCalls object in run_end.
        /// </summary>
        private readonly Dictionary<string, int> _toolCounts = new Dictionary<string, int>(StringComparer.Ordinal);
        /// <summary>
        /// Makes Dispose idempotent, so run_end is written once.
        /// </summary>
        private bool _ended;
        private int _modelCalls;
        private long _inputTokens, _cachedTokens, _outputTokens, _reasoningTokens;
        /// <summary>
        /// Reported in run_end unless SetOutcome replaces it with a non-blank value.
        /// </summary>
        private string _outcome = "ended";

        public AiRun(string assistant, string model)
        {
            _assistant = string.IsNullOrWhiteSpace(assistant) ? "Other" : assistant;
            // The first 12 hex digits of a new GUID tie together all entries of one run.
            Id = Guid.NewGuid().ToString("N").Substring(0, 12);
            Model = model;
        }

        public string Id { get; }
        public string Model { get; }

        /// <summary>
        /// Counts one model call, adds its token usage to the run totals and logs the call.
        /// continues is true when the options chained onto a previous response. Missing usage
        /// leaves the totals unchanged and omits the token fields; a missing detail block counts as
        /// 0.
        /// </summary>
        public void RecordResponse(string stage, OpenAIResponse response, ResponseCreationOptions options, long ms)
        {
            _modelCalls++;
            var d = new Dictionary<string, object>
            {
                ["stage"] = stage,
                ["ms"] = ms,
                ["responseId"] = response?.Id,
                ["status"] = response?.Status?.ToString(),
                ["continues"] = !string.IsNullOrEmpty(options?.PreviousResponseId)
            };
            var usage = response?.Usage;
            if(usage != null)
            {
                var cached = usage.InputTokenDetails?.CachedTokenCount ?? 0;
                var reasoning = usage.OutputTokenDetails?.ReasoningTokenCount ?? 0;
                _inputTokens += usage.InputTokenCount;
                _cachedTokens += cached;
                _outputTokens += usage.OutputTokenCount;
                _reasoningTokens += reasoning;
                d["inputTokens"] = usage.InputTokenCount;
                d["cachedTokens"] = cached;
                d["outputTokens"] = usage.OutputTokenCount;
                d["reasoningTokens"] = reasoning;
            }
            // Function names the model asked for in this response; the field is omitted when there
            // are none.
            var calls = response?.OutputItems?.OfType<FunctionCallResponseItem>().Select(call => call.FunctionName).ToList();
            if(calls != null && calls.Count > 0)
                d["toolsRequested"] = calls;
            Write("model_call", d);
        }

        /// <summary>
        /// A null tool name is counted under "?". An output starting with "[Error]" marks the call
        /// as failed and is logged as error; a null output counts as success with outputChars 0.
        /// </summary>
        public void RecordTool(string name, string argsJson, string output, long ms)
        {
            _toolCounts.TryGetValue(name ?? "?", out var count);
            _toolCounts[name ?? "?"] = count + 1;
            bool ok = output == null || !output.StartsWith("[Error]", StringComparison.Ordinal);
            var d = new Dictionary<string, object>
            {
                ["tool"] = name,
                ["ms"] = ms,
                ["args"] = AiDiagnosticsLog.Truncate(argsJson),
                ["outputChars"] = output?.Length ?? 0,
                ["error"] = ok ? null : AiDiagnosticsLog.Truncate(output)
            };
            Write("tool_call", d);

            // A tool output reporting {ok:false, errors:...} is also logged as a
            // separate validation failure.
            if(output != null && output.IndexOf("\"ok\":false", StringComparison.Ordinal) >= 0)
            {
                // A substring test gates the parse. If parsing fails, sbType stays null, retry
                // stays false and reason falls back to the whole output. sbType comes from the
                // "type" field of storyboard JSON that is itself a string inside the tool
                // arguments.
                string sbType = null, reason = null;
                bool retry = false;
                try
                {
                    var json = JObject.Parse(output);
                    reason = (string)json["errors"];
                    retry = (bool?)json["retry"] == true;
                    var storyboardJson = (string)JObject.Parse(argsJson ?? "{}")["storyboardJson"];
                    if(!string.IsNullOrWhiteSpace(storyboardJson))
                        sbType = (string)JObject.Parse(storyboardJson)["type"];
                }
                catch(Exception) { /* diagnostics must never affect flow */ }
                Write("validation_failed", new Dictionary<string, object>
                {
                    ["tool"] = name,
                    ["sbType"] = sbType,
                    ["retry"] = retry,
                    ["reason"] = AiDiagnosticsLog.Truncate(reason ?? output)
                });
            }
        }

        public void Event(string name, Dictionary<string, object> data = null) => Write(name, data ?? new Dictionary<string, object>());
        /// <summary>
        /// A blank outcome is ignored, keeping the previous value.
        /// </summary>
        public void SetOutcome(string outcome) { if(!string.IsNullOrWhiteSpace(outcome)) _outcome = outcome; }

        /// <summary>
        /// Header fields come first and data is copied after them. Null values are dropped, so
        /// optional fields are absent from the JSON line rather than null.
        /// </summary>
        public void Write(string eventName, Dictionary<string, object> data)
        {
            var entry = new Dictionary<string, object>
            {
                ["time"] = DateTime.Now.ToString("O"),
                ["run"] = Id,
                ["event"] = eventName
            };
            foreach(var pair in data)
                if(pair.Value != null) entry[pair.Key] = pair.Value;
            AiDiagnosticsLog.WriteLine(_assistant, entry);
        }

        /// <summary>
        /// Totals cover only the calls recorded through this instance.
        /// </summary>
        public void Dispose()
        {
            if(_ended) return;
            _ended = true;
            Write("run_end", new Dictionary<string, object>
            {
                ["outcome"] = _outcome,
                ["ms"] = _clock.ElapsedMilliseconds,
                ["modelCalls"] = _modelCalls,
                ["inputTokens"] = _inputTokens,
                ["cachedTokens"] = _cachedTokens,
                ["outputTokens"] = _outputTokens,
                ["reasoningTokens"] = _reasoningTokens,
                ["toolCalls"] = _toolCounts
            });
        }
    }
}
