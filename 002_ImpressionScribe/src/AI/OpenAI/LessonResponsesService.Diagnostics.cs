/*
 * Supplies the diagnostic plumbing of LessonResponsesService. A helper reads a streamed model
 * response into text along with timing data, response clients are cached per model, and trace
 * writers summarize lesson JSON, flag JSON that does not start and end with braces, and save
 * failure text to files. Trace output is written only when _trace exists and its mode is not Off.
 * Failure files go into a subfolder named by _runId: BeginRunDiagnostics sets a fresh id and
 * clears the per-run storyboard tracking collections, while EnsureRunId fills in an id only when
 * it is empty, so artifacts can be written before a run begins.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using global::OpenAI.Chat;
using global::OpenAI.Responses;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.ClientModel;

namespace ImpressionScribe.AI.OpenAI
{

    /// <summary>
    /// Handles authoring of XmlIntelliSense lessons via OpenAI models <br></br>
    /// providing three main capabilities: <br></br>
    /// 1) streams normative policy content from remote reference documents, <br></br>
    /// 2) generates or modifies lessons as structured JSON objects, <br></br>
    /// and 3) automatically validates and repairs the output to ensure schema safety.
    /// </summary>
    public sealed partial class LessonResponsesService
    {
        /// <summary>
        /// Returned to callers with validity, the final lesson JSON, collected log and warning
        /// lines, storyboard identifier lists grouped by outcome, and counts of repair attempts and
        /// model calls.
        /// </summary>
        public sealed class LessonServiceResult
        {
            public bool IsValid { get; set; }
            public List<string> ProgressLog { get; } = new List<string>();
            public List<string> StoryboardWarnings { get; } = new List<string>();
            public List<string> AddedStoryboardSbids { get; } = new List<string>();
            public List<string> FailedStoryboardSbids { get; } = new List<string>();
            public List<string> PartiallyUpdatedStoryboardSbids { get; } = new List<string>();
            public List<string> FullyUpdatedStoryboardSbids { get; } = new List<string>();
            public string LessonJson { get; set; } = string.Empty;
            public string ValidationErrors { get; set; } = string.Empty;
            public int RepairAttemptsUsed { get; set; }
            public int TotalModelCalls { get; set; }
            public ReferenceUseReport? References { get; set; }
        }

        /// <summary>
        /// Log and Busy are aliases with the same values as LogOnly and BusyOnly, so a switch
        /// cannot use both names of a pair as separate cases, and ToString may print either name.
        /// </summary>
        private enum ReportTarget
        {
            LogOnly = 0,
            BusyOnly = 1,
            LogAndBusy = 2,
            Log = LogOnly,
            Busy = BusyOnly,
        }

        #region Diagnostics Helpers

        /// <summary>
        /// FirstDeltaMs stays -1 when no text delta arrived; Text holds whatever was received even
        /// when Error is set.
        /// </summary>
        private sealed class StreamTextResult
        {
            public string? ResponseId { get; set; }
            public int DeltaCount { get; set; }
            public long TotalMs { get; set; }
            public string? FinishReason { get; set; }
            public Exception? Error { get; set; }
            public string Text { get; set; } = "";
            public long FirstDeltaMs { get; set; } = -1L;
        }

        /// <summary>
        /// Although it returns a Task, all the work runs synchronously on the caller's thread over
        /// the blocking streaming enumerable, and the result is wrapped with Task.FromResult. Only
        /// a null client or inputItems throws; any error during streaming, including cancellation,
        /// is caught and returned in Error together with the partial text.
        /// </summary>
        private Task<StreamTextResult> StreamResponseTextAsync(
            OpenAIResponseClient client,
            IEnumerable<ResponseItem> inputItems,
            ResponseCreationOptions options,
            string stage,
            CancellationToken token,
            IProgress<string>? progress = null)
        {
            void Trace(string msg)
            {
                if (_trace != null && _trace.Mode != AiTraceMode.Off)
                    _trace.WriteLine(msg);
            }

            if (client == null) throw new ArgumentNullException(nameof(client));
            if (inputItems == null) throw new ArgumentNullException(nameof(inputItems));
            // A null options is replaced by defaults so the trace line and the diagnostics
            // recording can read its properties.
            if (options == null) options = new ResponseCreationOptions();

            var result = new StreamTextResult();
            var sw = Stopwatch.StartNew();
            // Starts at 65,536 characters (1 << 16) to limit regrowth on long responses.
            var sb = new StringBuilder(1 << 16);

            Trace($"[STREAM_BEGIN] stage={stage} prev={(options.PreviousResponseId ?? "(null)")} maxOut={(options.MaxOutputTokenCount?.ToString() ?? "(null)")}");

            try
            {
                foreach (var upd in client.CreateResponseStreaming(inputItems, options, token))
                {
                    token.ThrowIfCancellationRequested();

                    switch (upd)
                    {
                        case StreamingResponseOutputTextDeltaUpdate delta:
                            // Time to first delta is set once, measured from the stopwatch start
                            // before the request begins.
                            if (result.FirstDeltaMs < 0) result.FirstDeltaMs = sw.ElapsedMilliseconds;
                            // Empty deltas are counted but are neither appended nor reported to
                            // progress.
                            result.DeltaCount++;
                            if (!string.IsNullOrEmpty(delta.Delta))
                            {
                                sb.Append(delta.Delta);
                                progress?.Report(delta.Delta);
                            }
                            break;

                        // Completed and failed updates both capture the response id and pass the
                        // full response to AiDiagnosticsLog, tagged with the stage.
                        case StreamingResponseCompletedUpdate completed:
                            result.ResponseId = completed.Response?.Id;
                            result.FinishReason = "completed probably";
                            AiDiagnosticsLog.Current?.RecordResponse(
                                stage + " (streamed)",
                                completed.Response,
                                options,
                                sw.ElapsedMilliseconds);
                            break;

                        case StreamingResponseFailedUpdate failed:
                            result.ResponseId = failed.Response?.Id;
                            result.FinishReason = "failed";
                            AiDiagnosticsLog.Current?.RecordResponse(
                                stage + " (streamed, failed)",
                                failed.Response,
                                options,
                                sw.ElapsedMilliseconds);
                            break;

                        default:
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                result.Error = ex;
            }
            finally
            {
                // Runs on both success and error, so the timing and the partial text are always
                // filled in.
                sw.Stop();
                result.TotalMs = sw.ElapsedMilliseconds;
                result.Text = sb.ToString();
            }

            Trace(
                $"[STREAM_END] stage={stage} ok={(result.Error == null)} firstDeltaMs={result.FirstDeltaMs} totalMs={result.TotalMs} deltas={result.DeltaCount} textLen={result.Text.Length} respId={result.ResponseId ?? "(unknown)"} finish={result.FinishReason ?? "(unknown)"}");

            if (result.Error != null)
            {
                // The artifacts include the text streamed before the failure, which shows where
                // the output stopped.
                LogFailureWithArtifacts(stage + "_STREAM_EXCEPTION", result.Error.ToString(), result.Text);
            }

            return Task.FromResult(result);
        }

        private OpenAIResponseClient GetResponsesClientCached(string? modelOrDeployment)
        {
            // Blank names use the default; other names are trimmed, so " model-a " and "model-a"
            // share one cached client.
            var key = string.IsNullOrWhiteSpace(modelOrDeployment) ? _defaultModelOrDeployment : modelOrDeployment.Trim();
            if (_responsesByKey.TryGetValue(key, out var c)) return c;

            // On a cache miss, the session creates a new client, which is stored for later calls.
            c = _session.GetResponsesClient(key);
            _responsesByKey[key] = c;
            return c;
        }

        /// <summary>
        /// Trace-only summary: the length and hash come from the original string, while the fields
        /// and the preview come from the text after any prefix before the first brace has been
        /// removed.
        /// </summary>
        private void LogLessonSummary(string label, string lessonJson)
        {
            if (_trace == null || _trace.Mode == AiTraceMode.Off) return;

            try
            {
                bool present = !string.IsNullOrWhiteSpace(lessonJson);
                int len = lessonJson?.Length ?? 0;
                string sha = AiTraceLogger.Sha256(lessonJson ?? "");

                string? id = null, title = null, identifier = null;
                int countSb = 0;

                if (present)
                {
                    // Best-effort: extract the JSON object start if there is any leading junk.
                    // This makes logging robust even if the model prefixes with "Result:" etc.
                    try
                    {
                        int brace = lessonJson!.IndexOf('{');
                        // IndexOf gives -1 when there is no brace and 0 when the text already
                        // starts with one; only a positive index cuts off a prefix.
                        if (brace > 0)
                            lessonJson = lessonJson.Substring(brace);
                    }
                    catch { }

                    try
                    {
                        var obj = JObject.Parse(lessonJson!);
                        id = (string?)obj["lessonid"];
                        title = (string?)obj["title"];
                        identifier = (string?)obj["identifier"];

                        if (obj["storyboards"] is JArray sbs)
                            countSb = sbs.Count;
                    }
                    catch
                    {
                        // -1 marks unparseable JSON, distinct from 0, which covers a missing or
                        // empty storyboards array.
                        countSb = -1;
                    }
                }

                _trace.WriteLine(
                    $"[{label}] {(present ? "present" : "missing")} " +
                    $"len={len} sha256={sha} storyboards={countSb} " +
                    $"id={(string.IsNullOrWhiteSpace(id) ? "(n/a)" : id)} title={(string.IsNullOrWhiteSpace(title) ? "(n/a)" : $"\"{title}\"")} identifier={(string.IsNullOrWhiteSpace(identifier) ? "(n/a)" : $"\"{identifier}\"")}");

                // In Verbose mode, include the first chunk of JSON so you can eyeball it fast.
                if (_trace.Mode == AiTraceMode.Verbose && present)
                {
                    // Keep this modest to avoid runaway logs. You can raise it if you often need to see whole lesson quickly.
                    string preview = lessonJson!.Length <= 4000
                        ? lessonJson
                        : lessonJson.Substring(0, 4000) + "\n...[truncated]...";

                    _trace.WriteLine($"[{label}_JSON_BEGIN]");
                    _trace.WriteLine(preview);
                    _trace.WriteLine($"[{label}_JSON_END]");
                }
            }
            catch (Exception ex)
            {
                // Any error while building the summary is shown in a dialog instead of being
                // thrown to the caller.
                MessageBox.Show($"Error saving AI log.\n{ex.Message}", "Log Error", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        /// <summary>
        /// Writes a FAIL trace line with lengths and hashes, then saves the errors and the JSON as
        /// UTF-8 files under ai_failures/&lt;runId&gt;. Nothing happens when tracing is off, and
        /// file system errors are not caught here.
        /// </summary>
        private void LogFailureWithArtifacts(string stage, string errors, string json)
        {
            if (_trace == null || _trace.Mode == AiTraceMode.Off) return;

            EnsureRunId();
            errors ??= string.Empty;
            json ??= string.Empty;

            _trace.WriteLine(
                $"[FAIL] stage={stage} " +
                $"errLen={errors.Length} errSha256={AiTraceLogger.Sha256(errors)} " +
                $"jsonLen={json.Length} jsonSha256={AiTraceLogger.Sha256(json)}");

            var dir = Path.Combine(Logger.GetLogFolder(), "ai_failures", _runId!);
            Directory.CreateDirectory(dir);

            // Invalid file-name characters become underscores, so "A/B" becomes "A_B". A repeated
            // stage in the same run overwrites its earlier files.
            var safeStage = string.Join("_", (stage ?? "UNKNOWN").Split(Path.GetInvalidFileNameChars()));
            var fileErrors = Path.Combine(dir, safeStage + "_errors.txt");
            var fileJson = Path.Combine(dir, safeStage + "_json.json");

            File.WriteAllText(fileErrors, errors, Encoding.UTF8);
            File.WriteAllText(fileJson, json, Encoding.UTF8);

            _trace.WriteLine($"[FAIL_ARTIFACTS] stage={stage} errorsFile=\"{fileErrors}\" jsonFile=\"{fileJson}\"");
        }

        private void LogJsonHealth(string stage, string json)
        {
            if (_trace == null || _trace.Mode == AiTraceMode.Off) return;
            json ??= "";

            // Only the first and last non-whitespace characters are checked; for example, output
            // cut off inside an array ends with "]" and is flagged.
            bool startsJson = json.TrimStart().StartsWith("{", StringComparison.Ordinal);
            bool endsJson = json.TrimEnd().EndsWith("}", StringComparison.Ordinal);

            _trace.WriteLine(
                $"[JSON_HEALTH] stage={stage} len={json.Length} startsWithBrace={startsJson} endsWithBrace={endsJson} sha256={AiTraceLogger.Sha256(json)}");

            if (!startsJson || !endsJson)
            {
                // For text of 300 characters or fewer, the head and the tail are both the whole
                // string.
                string head = json.Length > 300 ? json.Substring(0, 300) : json;
                string tail = json.Length > 300 ? json.Substring(json.Length - 300) : json;

                // Line breaks are flattened so each fragment stays on one trace line.
                _trace.WriteLine($"[JSON_SUSPECT] stage={stage} head={head.Replace("\r", "").Replace("\n", "\\n")}");
                _trace.WriteLine($"[JSON_SUSPECT] stage={stage} tail={tail.Replace("\r", "").Replace("\n", "\\n")}");

                LogFailureWithArtifacts(stage + "_SUSPECT_JSON", "Suspicious JSON (possible truncation).", json);
            }
        }


        private void EnsureRunId()
        {
            // Keeps an existing id so all artifacts of a run share one folder.
            if (!string.IsNullOrWhiteSpace(_runId)) return;
            _runId = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff");
        }

        private void BeginRunDiagnostics()
        {
            // Always replaces the id, giving the new run its own artifact folder, and clears the
            // tracking state left by the previous run.
            _runId = DateTime.Now.ToString("yyyyMMdd_HHmmss_fff");

            _storyboardSchemaAttempts.Clear();
            _pendingInvalidStoryboardJson.Clear();
            _storyboardParseAttempts.Clear();
            _pendingMalformedStoryboardJson.Clear();
        }

        /// <summary>
        /// Gives each distinct function name a number from the _toolAliasNext counter and reuses it
        /// on later calls; all blank names share the alias of "(unknown)".
        /// </summary>
        private int GetToolAlias(string functionName)
        {
            if (string.IsNullOrWhiteSpace(functionName)) functionName = "(unknown)";

            if (_toolAlias.TryGetValue(functionName, out var alias))
                return alias;

            alias = _toolAliasNext++;
            _toolAlias[functionName] = alias;
            return alias;
        }

        /// <summary>
        /// Returns the 64-character lowercase hex SHA-256 of the UTF-8 bytes; null is hashed as the
        /// empty string.
        /// </summary>
        private string Sha256(string text)
        {
            if (text == null) text = string.Empty;
            using var sha = SHA256.Create();
            var bytes = Encoding.UTF8.GetBytes(text);
            var hash = sha.ComputeHash(bytes);

            var sb = new StringBuilder(hash.Length * 2);
            for (int i = 0; i < hash.Length; i++)
                sb.Append(hash[i].ToString("x2"));

            return sb.ToString();
        }

        #endregion

        #region Fact-check editorial charter

        /// <summary>
        /// Carries a lesson JSON with its validity, error text, and counts of attempts and model
        /// calls.
        /// </summary>
        private sealed class RepairOutcome
        {
            public string? LessonJson { get; set; }
            public bool IsValid { get; set; }
            public string? Errors { get; set; }
            public int AttemptsUsed { get; set; }
            public int ModelCalls { get; set; }
        }

        /// <summary>
        /// Keys ignore case, so "Menu" and "menu" find the same entry.
        /// </summary>
        private static readonly Dictionary<string, int> CategoryCharBudgets =
    new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase)
    {
        ["unknown"] = 100,
        ["interaction"] = 12000,
        ["layout"] = 9000,
        ["menu"] = 1000,
        ["question"] = 5000,
        ["presentation"] = 12000,
        ["simulation"] = 5000,
        ["container"] = 500,
        ["other"] = 5000,
    };

        #endregion
    }
}
