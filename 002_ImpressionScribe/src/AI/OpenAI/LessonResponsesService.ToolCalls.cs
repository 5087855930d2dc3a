/*
 * Handles the model's function calls during lesson generation and applies the storyboard edits
 * that come through them. TryGetFunctionCalls pulls the call items out of a response.
 * ExecuteFunctionAsync dispatches each call by name and returns text to send back to the model;
 * handler errors become "[Error]" strings, while cancellation is rethrown. The read-only tools
 * serve layout, common, question and canvas data, and BuildGenerationReferences puts that same
 * data into the prompt up front. update_storyboard runs HandleUpdateStoryboardTool, which repairs,
 * validates and parses the JSON and writes it into the working lesson, using per-storyboard
 * counters so that malformed JSON and schema failures each get one automatic retry.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Impression.Persistence;
using ImpressionScribe.Dialogs;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed partial class LessonResponsesService
    {
        /// <summary>
        /// Resolves the storyboard a tool call refers to. It looks first in the tool's working
        /// lesson, then in the lesson held by StateData. As a last resort it uses the current
        /// StateData storyboard, when the id is blank or matches that storyboard's SBID ignoring
        /// case. Returns null when nothing matches.
        /// </summary>
        private Storyboard FindToolStoryboard(string storyboardId)
        {
            Storyboard candidate = null;
            if (!string.IsNullOrWhiteSpace(storyboardId))
            {
                // Any exception from the indexer lookups counts as not found. The working copy is
                // checked first so that edits already made by update_storyboard are seen.
                try { candidate = _toolWorkingLesson?.Storyboards[storyboardId]; if (candidate == null) candidate = StateData.Lesson?.Storyboards[storyboardId]; } catch { candidate = null; }
            }
            // A blank id falls back to whichever storyboard is current, so a call that omits
            // storyboardId still resolves when a storyboard is open.
            if (candidate == null && StateData.Storyboard != null && (string.IsNullOrWhiteSpace(storyboardId) || string.Equals(StateData.Storyboard.SBID, storyboardId, StringComparison.OrdinalIgnoreCase)))
            {
                candidate = StateData.Storyboard;
            }
            return candidate;
        }

        /// <summary>
        /// Collects every function-call item from the response output, in order. Returns false when
        /// the response or its output is null or holds no calls. The out list is non-null on every
        /// path.
        /// </summary>
        private static bool TryGetFunctionCalls(OpenAIResponse response, out List<FunctionCallResponseItem> calls)
        {
            calls = new List<FunctionCallResponseItem>();
            if (response == null || response.OutputItems == null) return false;

            foreach (var item in response.OutputItems)
                if (item is FunctionCallResponseItem call)
                    calls.Add(call);

            return calls.Count > 0;
        }

        /// <summary>
        /// Builds a valid example storyboard of the failed type for the model to copy. Returns null
        /// for a blank type, for a type with no layout summary, or for a type whose example was
        /// already sent, so each type's example is sent at most once.
        /// </summary>
        private string GetFailureExample(string sbType, string failedStoryboardJson = null)
        {
            if (string.IsNullOrWhiteSpace(sbType) || _examplesSentForTypes.Contains(sbType)) return null;
            var layout = FindLayoutSummary(sbType);
            if (layout == null) return null;
            // The type is recorded as sent only after its layout was found, so types with no
            // layout summary are never recorded.
            _examplesSentForTypes.Add(sbType);
            AiDiagnosticsLog.Current?.Event("example_sent", new Dictionary<string, object> { ["sbType"] = sbType, ["source"] = "factory" });
            // The example gets a fresh GUID as its id and the title "Example <type>". It is also
            // passed the action types found in the failed JSON, together with the allowed canvas
            // element kinds.
            return ExampleStoryboardFactory.CreateExampleStoryboardJson(layout, _commonLayoutSummary, Guid.NewGuid().ToString(), "Example " + sbType, string.Empty, string.Empty, 0, true, 3, true, ActionTypesIn(failedStoryboardJson), CanvasActionsJsonSummarizer.AllowedElementKinds);
        }

        /// <summary>
        /// Produces a whole-lesson example that shows the expected structure, or returns null. The
        /// sent flag is set before the example is built, so an example that fails validation or
        /// throws is not attempted again either.
        /// </summary>
        private string GetStructureRepairExample()
        {
            if (_structureExampleSent || _layoutSummaries == null || _layoutSummaries.Count == 0) return null;
            _structureExampleSent = true;
            try
            {
                var example = JObject.Parse(ExampleLessonFactory.CreateExampleLessonJson(_layoutSummaries, _commonLayoutSummary, null, "Example Lesson Structure", "LESSON-EXAMPLE", string.Empty, null, false, 6, false, 2, 3, 2, 2, 2));
                // Every storyboard in the example has its properties and children replaced by
                // empty containers, which leaves only the outline. A missing storyboards array
                // gives an empty loop.
                foreach (var storyboard in (example["storyboards"] as JArray ?? new JArray()).OfType<JObject>())
                {
                    // Keep the structural example minimal but complete enough for the parser/schema to accept.
                    storyboard["properties"] = new JObject { ["name"] = "properties", ["props"] = new JObject() };
                    storyboard["children"] = new JObject { ["name"] = "children", ["children"] = new JArray() };
                }
                var exampleJson = example.ToString(Formatting.None);
                // TryValidateLessonJson takes its string by reference, so a copy is passed in and
                // the unmodified serialization is what gets returned.
                var parsed = exampleJson; string errs;
                // An example that fails the same validation applied to model output is logged with
                // truncated errors and dropped rather than shown to the model.
                if (!TryValidateLessonJson(ref parsed, out errs)) { AiDiagnosticsLog.Current?.Event("structure_example_invalid", new Dictionary<string, object> { ["errors"] = AiDiagnosticsLog.Truncate(errs) }); return null; }
                AiDiagnosticsLog.Current?.Event("example_sent", new Dictionary<string, object> { ["sbType"] = "(lesson structure)", ["source"] = "factory", ["chars"] = exampleJson.Length });
                return exampleJson;
            }
            catch (Exception ex) { AiDiagnosticsLog.Current?.Event("structure_example_invalid", new Dictionary<string, object> { ["errors"] = AiDiagnosticsLog.Truncate(ex.Message) }); return null; }
        }

        /// <summary>
        /// Lists the action types in a storyboard's JSON. Blank input, or text that Json.NET cannot
        /// parse as an object, gives an empty list instead of an error.
        /// </summary>
        private static List<string> ActionTypesIn(string storyboardJson)
        {
            if (string.IsNullOrWhiteSpace(storyboardJson)) return new List<string>();
            try { return CanvasActionsJsonSummarizer.ActionTypesIn(JObject.Parse(storyboardJson)); } catch (JsonException) { return new List<string>(); }
        }

        /// <summary>
        /// Pulls the first "type" string value straight from the raw text with a regex, so it still
        /// works on JSON too broken to parse. Example: {"sbid":"a1","type":"quiz"} gives quiz, and
        /// text with no match gives null. If a nested object's type appears before the top-level
        /// one, the nested value is the one returned.
        /// </summary>
        private static string GetRawStoryboardType(string storyboardJson)
        { var m = Regex.Match(storyboardJson ?? string.Empty, "\"type\"\\s*:\\s*\"([^\"]+)\""); return m.Success ? m.Groups[1].Value : null; }

        /// <summary>
        /// Returns the first layout summary whose sbType equals the given type ignoring case.
        /// Returns null when summaries are not loaded or the type is blank.
        /// </summary>
        private LayoutSummary FindLayoutSummary(string sbType)
        {
            if (_layoutSummaries == null || string.IsNullOrWhiteSpace(sbType))
                return null;

            return _layoutSummaries.Find(l =>
                string.Equals(l.sbType, sbType, StringComparison.OrdinalIgnoreCase));
        }

        // tool functions

        private string GetStoryboardLayoutInfoJson(string sbType)
        {
            // An unknown type gets a plain sentence rather than JSON; the model receives it as the
            // tool result either way.
            var layout = FindLayoutSummary(sbType);
            if (layout == null)
                return $"No layout found for sbType '{sbType}'.";

            // Serialized compactly with System.Text.Json, not with the Newtonsoft serializer used
            // for tool results elsewhere in this class.
            return System.Text.Json.JsonSerializer.Serialize(layout, new System.Text.Json.JsonSerializerOptions { WriteIndented = false });
        }

        /// <summary>
        /// Returns a small JSON error object rather than null when the common layout has not been
        /// set.
        /// </summary>
        private string GetCommonLayoutInfoJson() => _commonLayoutSummary != null ? System.Text.Json.JsonSerializer.Serialize(_commonLayoutSummary, new System.Text.Json.JsonSerializerOptions { WriteIndented = false }) : "{\"error\":\"Common layout not set.\"}";
        private static string GetQuestionSpecificInfoJson() => System.Text.Json.JsonSerializer.Serialize(QuestionSpecificInfoProvider.GetQuestionSpecificInfo(), new System.Text.Json.JsonSerializerOptions { WriteIndented = false });
        /// <summary>
        /// Reads the project's persisted "Actions" collection, defaulting to an empty one, and
        /// summarizes its XML as JSON. An empty collection gives an error object instead.
        /// </summary>
        private static string GetCanvasLayoutInfoJson() { var actions = ProjectProperties.Canvas.GetPPC("Actions", new PersistedPropertiesCollection("Actions")); return actions.Length == 0 ? "{\"error\":\"No canvas actions found.\"}" : CanvasActionsJsonSummarizer.SummarizeActionsToJson(actions.ToXmlString(true), true); }

        // The layout/common/canvas/question record for each named storyboard kind that appears in the lesson,
        // so the model hardly ever needs a get_* tool call.
        private string BuildGenerationReferences(Lesson lesson)
        {
            // Collects the distinct storyboard types in lesson order, compared ignoring case; null
            // storyboards and blank types are skipped. Example: types Quiz, quiz and Text give
            // Quiz then Text, and the first spelling is kept.
            var referencedTypes = new List<string>();
            if (lesson != null)
                foreach (var s in lesson.Storyboards)
                {
                    var sbType = s == null ? null : s.SBType;
                    if (!string.IsNullOrWhiteSpace(sbType) && !referencedTypes.Contains(sbType, StringComparer.OrdinalIgnoreCase))
                        referencedTypes.Add(sbType);
                }

            // These flags decide whether the question and canvas sections are appended. Each
            // becomes true as soon as any referenced layout calls for it.
            bool usesQuestions = false, usesCanvas = false;
            var sb = new StringBuilder();
            sb.AppendLine("REFERENCES FOR THIS LESSON (already provided; do not call the tools that return them):");
            sb.AppendLine(ExampleStoryboardFactory.FormatNote);
            foreach (var sbType in referencedTypes)
            {
                // Container storyboards get no layout block and cannot set either flag.
                if (string.Equals(sbType, "container", StringComparison.OrdinalIgnoreCase)) continue;
                var layout = FindLayoutSummary(sbType);
                // A type with no layout summary still gets a block, holding the "No layout found"
                // sentence, but it cannot set either flag.
                if (layout != null)
                {
                    usesQuestions |= string.Equals(layout.category, "question", StringComparison.OrdinalIgnoreCase);
                    usesCanvas |= CanvasActionsJsonSummarizer.UsesCanvas(layout);
                }
                // Each block is fenced with the tool name and argument, so the model can match it
                // to the call it would otherwise make.
                sb.AppendLine("--- start get_storyboard_layout_info(\"" + sbType + "\") ---");
                sb.AppendLine(GetStoryboardLayoutInfoJson(sbType));
                sb.AppendLine("--- end get_storyboard_layout_info(\"" + sbType + "\") ---");
            }
            // The common layout is always included, whatever types the lesson uses.
            sb.AppendLine("--- start get_common_layout_info ---");
            sb.AppendLine(GetCommonLayoutInfoJson());
            sb.AppendLine("--- end get_common_layout_info ---");
            if (usesQuestions)
            {
                sb.AppendLine("--- start get_question_specific_info ---");
                sb.AppendLine(GetQuestionSpecificInfoJson());
                sb.AppendLine("--- end get_question_specific_info ---");
            }
            if (usesCanvas)
            {
                sb.AppendLine("--- start get_canvas_layout_info ---");
                sb.AppendLine(GetCanvasLayoutInfoJson());
                sb.AppendLine("--- end get_canvas_layout_info ---");
            }
            return sb.ToString();
        }

        /// <summary>
        /// Runs one function call and returns the text sent back to the model. Successes and
        /// failures are both timed, recorded in the diagnostics log and traced. Any exception other
        /// than cancellation becomes an "[Error] Tool handler failed" string, so one bad call does
        /// not end the run.
        /// </summary>
        private async Task<string> ExecuteFunctionAsync(FunctionCallResponseItem call, CancellationToken token)
        {
            var sw = Stopwatch.StartNew();
            // The numeric alias appears in every trace line for this call, so its start, result
            // and failure lines can be matched up.
            int toolN = GetToolAlias(call?.FunctionName);
            string argsJson = string.Empty;
            try
            {
                argsJson = GetArgsJson(call) ?? string.Empty;
                // Arguments are parsed into a string dictionary. Each case reads its keys with
                // TryGetValue, so a missing key simply yields null.
                var args = SafeParseArgs(argsJson);

                // Verbose tracing writes the raw arguments; any other active mode writes only
                // their SHA-256.
                if (_trace != null && _trace.Mode != AiTraceMode.None)
                {
                    if (_trace.Mode == AiTraceMode.Verbose)
                        _trace.WriteLine($"[Tool {toolN}] called name={call.FunctionName} args={argsJson}");
                    else
                        _trace.WriteLine($"[Tool {toolN}] called argsSha256={Sha256(argsJson)}");
                }

                string result;
                switch (call.FunctionName)
                {
                    case "get_simulation_authoring_guidelines":
                        result = SimulationAuthoringReference.Read();
                        break;

                    case "get_storyboard_layout_info":
                        {
                            var sbType = args.TryGetValue("sbType", out var t) ? t : null;
                            if (string.IsNullOrWhiteSpace(sbType))
                            {
                                result = "Missing sbType parameter.";
                                break;
                            }

                            // "*" returns only the list of known type names, e.g. {"types":[...]},
                            // instead of one layout; the list is empty when no summaries are
                            // loaded.
                            if (sbType == "*")
                            {
                                var all = _layoutSummaries == null
                                    ? new List<string>()
                                    : _layoutSummaries.ConvertAll(l => l.sbType);

                                result = System.Text.Json.JsonSerializer.Serialize(new { types = all }, new System.Text.Json.JsonSerializerOptions { WriteIndented = false });
                                break;
                            }

                            result = GetStoryboardLayoutInfoJson(sbType);
                            break;
                        }

                    case "get_common_layout_info":
                        result = GetCommonLayoutInfoJson();
                        break;

                    case "get_canvas_layout_info":
                        result = GetCanvasLayoutInfoJson();
                        break;

                    case "get_question_specific_info":
                        result = GetQuestionSpecificInfoJson();
                        break;

                    case "update_storyboard":
                        {
                            // The update is handled synchronously. Every result from
                            // HandleUpdateStoryboardTool is a JSON object with an ok field.
                            var storyboardJson = args.TryGetValue("storyboardJson", out var v) ? v : null;
                            result = HandleUpdateStoryboardTool(storyboardJson);
                            break;
                        }
                    case "get_audio_sequencer_timing":
                        {
                            var narration = args.TryGetValue("audioScript", out var n) ? n : null;
                            var storyboardId = args.TryGetValue("storyboardId", out var sb) ? sb : null;
                            // Self-guard: only applies to a storyboard that actually hosts an Audio Sequencer.
                            var ownerLayout = LayoutOfToolStoryboard(storyboardId);
                            // When no layout is found for the storyboard, the check is skipped and
                            // timing is still resolved. Only a known layout without an Audio
                            // Sequencer is rejected.
                            if (ownerLayout != null && ownerLayout.children?.hasAudioSequencer != true)
                            {
                                result = "{\"ok\":false,\"error\":\"This storyboard has no Audio Sequencer; get_audio_sequencer_timing does not apply to it.\"}";
                                break;
                            }
                            // Any existing Audio Sequencer asset for the storyboard is handed to
                            // the tool along with the narration and the cancellation token.
                            var existingAudio = GetExistingAudioSequencerAsset(storyboardId);
                            ReportBoth("Resolving Audio Sequencer timing...");
                            result = await _audioSequencerTool.GetOrGenerateAsync(narration, existingAudio, token);
                            // The tool's JSON carries this flag when generation is disabled, and
                            // the user is told that the timing was left for later.
                            if (result != null && result.Contains("\"generationDisabled\":true"))
                                ReportBoth("An Audio Sequencer storyboard has no existing audio with captions, and narration is set to Don't generate, so its timing was left for later.");
                            break;
                        }
                    case "measure_canvas_text":
                        // This tool receives the raw argument JSON rather than the parsed
                        // dictionary.
                        result = await CanvasTextMeasurementTool.ExecuteAsync(argsJson, token);
                        break;

                    case "get_canvas_background":
                        {
                            var sbId = args.TryGetValue("storyboardId", out var sb) ? sb : null;
                            // The model may call this for any storyboard; don't generate anything for one that
                            // doesn't use a canvas.
                            var ownerLayout = LayoutOfToolStoryboard(sbId);
                            // useCanvas holds a string, so only a case-insensitive "true" passes.
                            // Unknown layouts skip the check, as in the audio case.
                            if (ownerLayout != null && !string.Equals(ownerLayout.useCanvas, "true", StringComparison.OrdinalIgnoreCase))
                            {
                                result = "{\"ok\":false,\"error\":\"This storyboard does not use a canvas; get_canvas_background does not apply to it.\"}";
                                break;
                            }
                            var filename = args.TryGetValue("filename", out var fn) ? fn : null;
                            var description = args.TryGetValue("description", out var d) ? d : null;
                            var basedOn = args.TryGetValue("basedOn", out var bo) ? bo : null;
                            // The busy message mentions generation only when a description was
                            // given.
                            ReportBoth(string.IsNullOrWhiteSpace(description) ? "Looking at the canvas background..." : "Preparing the canvas background (generating it if needed)...");
                            // FindToolStoryboard may return null when the id matches nothing, and
                            // the background tool receives that null as is.
                            var bg = await _canvasBackgroundTool.GetOrGenerateAsync(FindToolStoryboard(sbId), filename, description, basedOn, token);
                            // Results that carry a stage image are queued in _pendingCanvasImages.
                            // Only the JSON text goes back as the tool result.
                            if (bg.StagePng != null) _pendingCanvasImages.Add(bg);
                            if (!string.IsNullOrWhiteSpace(bg.Notice)) ReportBoth(bg.Notice);
                            result = bg.Json;
                            break;
                        }

                    default:
                        // Any other name goes to the references handler if it claims that name;
                        // otherwise an error string names the unhandled tool.
                        if (_references != null && _references.Handles(call.FunctionName))
                        {
                            if (call.FunctionName == "search_references")
                            {
                                // Give the reference search its own busy message, including the query.
                                string shown = args.TryGetValue("query", out var rq) && !string.IsNullOrWhiteSpace(rq) ? rq.Trim() : null;
                                // Long queries are shortened for the busy line. Example: for a
                                // 100-character query, the first 70 characters are shown, with
                                // trailing spaces trimmed and an ellipsis added.
                                if (shown != null && shown.Length > 70) shown = shown.Substring(0, 70).TrimEnd() + "…";
                                _reportCurrentRun?.Invoke(shown == null ? "Searching the lesson's references..." : "Searching the references: “" + shown + "”", ReportTarget.BusyOnly);
                            }
                            result = await _references.ExecuteAsync(call.FunctionName, argsJson, token);
                        }
                        else
                            result = "[Error] Unhandled tool: " + call.FunctionName;
                        break;
                }
                sw.Stop();
                AiDiagnosticsLog.Current?.RecordTool(call?.FunctionName, argsJson, result, sw.ElapsedMilliseconds);
                if (_trace != null && _trace.Mode != AiTraceMode.None)
                {
                    if (_trace.Mode == AiTraceMode.Verbose)
                        _trace.WriteLine($"[Tool {toolN}] ok ms={sw.ElapsedMilliseconds} outLen={result?.Length ?? 0} out={result}");
                    else
                        _trace.WriteLine($"[Tool {toolN}] ok ms={sw.ElapsedMilliseconds} outLen={result?.Length ?? 0} outSha256={Sha256(result)}");
                }
                return result;
            }
            catch (OperationCanceledException) { throw; }
            catch (Exception ex)
            {
                // Cancellation is rethrown by the catch above, and everything else lands here. The
                // failure is recorded with its elapsed time, like a success, and returned to the
                // model as text.
                sw.Stop();
                AiDiagnosticsLog.Current?.RecordTool(call?.FunctionName, argsJson, "[Error] Tool handler failed: " + ex.Message, sw.ElapsedMilliseconds);
                if (_trace != null && _trace.Mode != AiTraceMode.None)
                {
                    if (_trace.Mode == AiTraceMode.Verbose)
                        _trace.WriteLine($"[Tool {toolN}] FAIL ms={sw.ElapsedMilliseconds} name={call?.FunctionName} err={ex}");
                    else
                        _trace.WriteLine($"[Tool {toolN}] FAIL ms={sw.ElapsedMilliseconds} err={ex.GetType().Name}: {ex.Message}");
                }
                return $"[Error] Tool handler failed: {ex.Message}";
            }
        }

        /// <summary>
        /// Checks a storyboard against presentation-sequencer rules, using the layout summary for
        /// its trimmed type. The layout may be null and is passed on as is.
        /// </summary>
        private bool TryValidatePresentationSequencerStoryboard(JObject storyboardObject, out string errors)
        {
            string sbType = ((string)storyboardObject?["type"])?.Trim();
            LayoutSummary layout = _layoutSummaries?.FirstOrDefault(candidate =>
                string.Equals(candidate.sbType, sbType, StringComparison.OrdinalIgnoreCase));
            return PresentationSequencerGuidance.TryValidateStoryboard(storyboardObject, layout, out errors);
        }
        /// <summary>
        /// Applies one update_storyboard call to the working lesson and returns a JSON result for
        /// the model. The steps run in order: robust parse, object check, deleted-sbid check,
        /// content validators, schema check, Storyboard.FromJson, identity checks, then the write.
        /// Most failures register a failure and return ok=false. Malformed JSON and schema errors
        /// each get one retry request per storyboard key, after which content is salvaged where
        /// possible; allowSchemaRetry false turns off both retries.
        /// </summary>
        private string HandleUpdateStoryboardTool(string storyboardJson, bool allowSchemaRetry = true)
        {
            // Holds the storyboard's id once known, so failure messages and the final catch can
            // name the storyboard.
            string identityBeforeParse = null;
            string schemaErrors = null;
            // Set when content is kept despite schema errors or parse warnings. It turns the final
            // result into partialSuccess and the registration into a partial success.
            bool keepPartialAfterDuplicateSchemaFailure = false;

            try
            {
                if (_toolWorkingLesson == null)
                {
                    RegisterStoryboardUpdateFailure(null, "Working lesson is not initialized.");
                    return JsonConvert.SerializeObject(new { ok = false, error = "Working lesson is not initialized." });
                }

                if (string.IsNullOrWhiteSpace(storyboardJson))
                {
                    RegisterStoryboardUpdateFailure(null, "Missing storyboardJson.");
                    return JsonConvert.SerializeObject(new { ok = false, error = "Missing storyboardJson." });
                }

                JToken token;
                string normalizedJson;
                string jsonParseReport;
                // TryParseRobust attempts repairs while parsing; on failure, jsonParseReport
                // explains why.
                if (!JsonRepair.TryParseRobust(storyboardJson, out token, out normalizedJson, out jsonParseReport))
                {
                    var err = "Invalid storyboard JSON: " + jsonParseReport;
                    string storyboardTitle;
                    // The retry key is derived from the raw text because nothing could be parsed;
                    // the same call also yields a title for the message.
                    var retryKey = GetStoryboardRetryIdentityFromRaw(storyboardJson, out identityBeforeParse, out storyboardTitle);
                    int attemptsForStoryboard;
                    _storyboardParseAttempts.TryGetValue(retryKey, out attemptsForStoryboard);
                    // On the first malformed attempt for this key, the bad JSON is kept and the
                    // model is asked to regenerate the storyboard, with an example of its type if
                    // one is still unsent. A second malformed attempt skips this branch.
                    if (allowSchemaRetry && attemptsForStoryboard == 0)
                    {
                        _storyboardParseAttempts[retryKey] = 1;
                        _pendingMalformedStoryboardJson[retryKey] = storyboardJson;
                        string msg = "Lesson '" + GetLessonDisplayTitle() + "', storyboard '" + storyboardTitle + "' contained malformed generated data. Impression is automatically asking the model to regenerate this storyboard. " + err;
                        ReportLog(msg);
                        return JsonConvert.SerializeObject(new { ok = false, retryRequested = true, error = msg, validJsonExample = GetFailureExample(GetRawStoryboardType(storyboardJson), storyboardJson) });
                    }
                    // Later attempts stop retrying: the pending copy is dropped and, if possible,
                    // only the storyboard's title is salvaged and reported as a partial success.
                    _storyboardParseAttempts[retryKey] = attemptsForStoryboard + 1;
                    _pendingMalformedStoryboardJson.Remove(retryKey);
                    string fallbackSbid;
                    string fallbackMessage;
                    if (TryApplyStoryboardTitleFallback(storyboardJson, out fallbackSbid, out fallbackMessage))
                    {
                        RegisterStoryboardPartialSuccess(fallbackSbid, fallbackMessage);
                        return JsonConvert.SerializeObject(new { ok = true, partialSuccess = true, warning = fallbackMessage });
                    }
                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        err = "Storyboard '" + identityBeforeParse + "': " + err;
                    RegisterStoryboardUpdateFailure(identityBeforeParse, err);
                    return JsonConvert.SerializeObject(new { ok = false, error = err });
                }

                var storyboardObject = token as JObject;
                if (storyboardObject == null)
                {
                    var err = "storyboardJson must be a single storyboard JSON object.";
                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        err = "Storyboard '" + identityBeforeParse + "': " + err;
                    RegisterStoryboardUpdateFailure(identityBeforeParse, err);
                    return JsonConvert.SerializeObject(new { ok = false, error = err });
                }

                // From here on, the sbid in the parsed object names the storyboard in messages.
                identityBeforeParse = ((string)storyboardObject["sbid"])?.Trim();

                // A storyboard deleted from the lesson map must never be written back into the lesson.
                if (!string.IsNullOrEmpty(identityBeforeParse) && _ignoredSbids.Contains(identityBeforeParse))
                    return JsonConvert.SerializeObject(new { ok = false, error = "Storyboard '" + identityBeforeParse + "' was deleted from the lesson map. Do not update it." });

                // This key indexes the schema retry state for this storyboard. It is also used to
                // clear any malformed-JSON state, now that parsing has succeeded.
                string schemaRetryKey = GetStoryboardSchemaRetryKey(storyboardObject, identityBeforeParse);
                string lessonDisplayTitle = GetLessonDisplayTitle();
                string storyboardDisplayTitle = GetStoryboardDisplayTitle(storyboardObject, identityBeforeParse);

                _storyboardParseAttempts.Remove(schemaRetryKey);
                _pendingMalformedStoryboardJson.Remove(schemaRetryKey);

                string requiredErrors;
                // Required fields, canvas content, canvas elements and sequencer rules are checked
                // in that order, and the first failure stops the update. The first three failures
                // also attach an example of the storyboard's type.
                if (!RequiredFieldsValidator.TryValidate(storyboardObject, out requiredErrors))
                {
                    string msg = "Required content validation failed:\n" + requiredErrors;
                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        msg = "Storyboard '" + identityBeforeParse + "': " + msg;

                    RegisterStoryboardUpdateFailure(identityBeforeParse, msg);
                    return JsonConvert.SerializeObject(new { ok = false, error = msg, validJsonExample = GetFailureExample((string)storyboardObject["type"], storyboardObject.ToString(Formatting.None)) });
                }

                string canvasErrors;
                // Canvas content is checked against the layout for the storyboard's type, which is
                // null for an unknown type.
                if (!CanvasActionsJsonSummarizer.TryValidateCanvasContent(storyboardObject, FindLayoutSummary((string)storyboardObject["type"]), out canvasErrors))
                {
                    string msg = "Canvas validation failed:\n" + canvasErrors;
                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        msg = "Storyboard '" + identityBeforeParse + "': " + msg;

                    RegisterStoryboardUpdateFailure(identityBeforeParse, msg);
                    return JsonConvert.SerializeObject(new { ok = false, error = msg, validJsonExample = GetFailureExample((string)storyboardObject["type"], storyboardObject.ToString(Formatting.None)) });
                }

                string canvasElementErrors;
                if (!CanvasActionsJsonSummarizer.TryValidateCanvasElements(storyboardObject, out canvasElementErrors))
                {
                    string msg = "Canvas element validation failed:\n" + canvasElementErrors;
                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        msg = "Storyboard '" + identityBeforeParse + "': " + msg;
                    RegisterStoryboardUpdateFailure(identityBeforeParse, msg);
                    return JsonConvert.SerializeObject(new { ok = false, error = msg, validJsonExample = GetFailureExample((string)storyboardObject["type"], storyboardObject.ToString(Formatting.None)) });
                }

                // The JSON is re-serialized from the object here, after the validators ran, so
                // FromJson below reads this object's current content rather than the repaired
                // text.
                normalizedJson = storyboardObject.ToString(Formatting.None);

                string sequencerErrors;
                // Sequencer failures return the validator's text without an example.
                if (!TryValidatePresentationSequencerStoryboard(storyboardObject, out sequencerErrors))
                {
                    string msg = sequencerErrors;
                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        msg = "Storyboard '" + identityBeforeParse + "': " + msg;
                    RegisterStoryboardUpdateFailure(identityBeforeParse, msg);
                    return JsonConvert.SerializeObject(new { ok = false, error = msg });
                }

                // Validate the original JSON against the schema before parsing it.
                if (_storyboardSchema != null)
                {
                    IList<string> errors;
                    // Schema validation runs only when a schema is loaded. Its errors are joined
                    // with " | " and reused in later messages and warnings.
                    if (!token.IsValid(_storyboardSchema, out errors))
                    {
                        schemaErrors = string.Join(" | ", errors ?? new List<string>());

                        int attemptsForStoryboard;
                        _storyboardSchemaAttempts.TryGetValue(schemaRetryKey, out attemptsForStoryboard);

                        // On the first schema failure for this key, the raw JSON is stored and the
                        // model is asked to correct it. A repeat failure, or any failure when
                        // retries are off, carries on to parsing with the partial flag set.
                        if (allowSchemaRetry && attemptsForStoryboard == 0)
                        {
                            _storyboardSchemaAttempts[schemaRetryKey] = 1;
                            _pendingInvalidStoryboardJson[schemaRetryKey] = storyboardJson;
                            string retryMessage = "Lesson '" + lessonDisplayTitle + "', storyboard '" + storyboardDisplayTitle + "' did not pass JSON schema validation. Impression is automatically asking the model to correct the generated content. " + schemaErrors;
                            ReportLog(retryMessage);

                            return JsonConvert.SerializeObject(new
                            {
                                ok = false,
                                retryRequested = true,
                                error = retryMessage,
                                validJsonExample = GetFailureExample((string)storyboardObject["type"], storyboardObject.ToString(Formatting.None))
                            });
                        }

                        // Retry already happened (or not allowed) and still invalid: keep going with what we can read.
                        keepPartialAfterDuplicateSchemaFailure = true;
                        _storyboardSchemaAttempts[schemaRetryKey] = attemptsForStoryboard + 1;
                        _pendingInvalidStoryboardJson.Remove(schemaRetryKey);
                        ReportLog("Lesson '" + lessonDisplayTitle + "', storyboard '" + storyboardDisplayTitle + "' still contained invalid generated content after an automatic correction attempt. Impression kept the content it could recover. Review this storyboard before publishing. " + schemaErrors);
                    }
                    else
                    {
                        // A schema pass clears any earlier attempt count and pending copy for this
                        // key.
                        _storyboardSchemaAttempts.Remove(schemaRetryKey);
                        _pendingInvalidStoryboardJson.Remove(schemaRetryKey);
                    }
                }

                Storyboard parsed;
                try
                {
                    List<string> parseWarnings;
                    // FromJson may return null, throw, or succeed with warnings, and each outcome
                    // is handled separately below.
                    parsed = Storyboard.FromJson(normalizedJson, out parseWarnings);
                    // A null result first tries to keep just the title. Otherwise the failure
                    // message carries the schema errors and an example.
                    if (parsed == null)
                    {
                        string error = "Storyboard parse failed.";
                        if (!string.IsNullOrWhiteSpace(schemaErrors))
                            error = error + " " + schemaErrors;
                        string fallbackSbid;
                        string fallbackMessage;
                        if (TryApplyStoryboardTitleFallback(storyboardJson, out fallbackSbid, out fallbackMessage))
                        {
                            ReportBusy("Storyboard parse failed. Storyboard title recovered.");
                            RegisterStoryboardPartialSuccess(fallbackSbid, fallbackMessage);
                            return JsonConvert.SerializeObject(new { ok = true, partialSuccess = true, warning = fallbackMessage });
                        }

                        if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                            error = "Storyboard '" + identityBeforeParse + "': " + error;

                        ReportBusy("Storyboard parse failed.");
                        RegisterStoryboardUpdateFailure(identityBeforeParse, error);
                        return JsonConvert.SerializeObject(new { ok = false, error = error, validJsonExample = GetFailureExample((string)storyboardObject["type"], storyboardObject.ToString(Formatting.None)) });
                    }

                    // Warnings mean some properties could not be read. The storyboard is still
                    // applied but reported as partial, and the warnings are merged with any schema
                    // errors. The log line is written only when the schema path has not already
                    // logged one.
                    if (parseWarnings != null && parseWarnings.Count > 0)
                    {
                        string warning = string.Join(" | ", parseWarnings);
                        if (!string.IsNullOrWhiteSpace(schemaErrors))
                            warning = warning + " | " + schemaErrors;

                        if (keepPartialAfterDuplicateSchemaFailure)
                            schemaErrors = warning;
                        else
                        {
                            keepPartialAfterDuplicateSchemaFailure = true;
                            schemaErrors = warning;
                            ReportLog("Lesson '" + lessonDisplayTitle + "', storyboard '" + storyboardDisplayTitle + "' contained generated properties that could not be read. Impression kept the remaining recoverable content. Review this storyboard before publishing. " + warning);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions from parsing follow the same title-fallback path as a null
                    // result, but without an example.
                    string error = "Storyboard parse failed: " + ex.Message;
                    if (!string.IsNullOrWhiteSpace(schemaErrors))
                        error = error + " | " + schemaErrors;
                    string fallbackSbid;
                    string fallbackMessage;
                    if (TryApplyStoryboardTitleFallback(storyboardJson, out fallbackSbid, out fallbackMessage))
                    {
                        ReportBusy("Storyboard parse failed. Storyboard title recovered.");
                        RegisterStoryboardPartialSuccess(fallbackSbid, fallbackMessage);
                        return JsonConvert.SerializeObject(new { ok = true, partialSuccess = true, warning = fallbackMessage });
                    }

                    if (!string.IsNullOrWhiteSpace(identityBeforeParse))
                        error = "Storyboard '" + identityBeforeParse + "': " + error;

                    ReportBusy("Storyboard parse failed.");
                    RegisterStoryboardUpdateFailure(identityBeforeParse, error);
                    return JsonConvert.SerializeObject(new { ok = false, error = error });
                }

                // A parsed storyboard must carry an sbid to be matched to the lesson.
                if (string.IsNullOrWhiteSpace(parsed.SBID))
                {
                    ReportBusy("Storyboard parse failed. Storyboard sbid is missing.");
                    var error = "Storyboard sbid is missing.";
                    RegisterStoryboardUpdateFailure(null, error);
                    return JsonConvert.SerializeObject(new { ok = false, error = error });
                }

                // Placeholder titles are rejected with an error naming the storyboard by its
                // identifier, or by its sbid when the identifier is null.
                if (IsPlaceholderStoryboardTitle(parsed.Title))
                {
                    var error = "Storyboard '" + (parsed.Identifier ?? parsed.SBID) + "' must have a concise, meaningful title; '" + (parsed.Title ?? string.Empty) + "' is a placeholder.";
                    RegisterStoryboardUpdateFailure(parsed.SBID, error);
                    return JsonConvert.SerializeObject(new { ok = false, error = error });
                }

                var oldSb = _toolWorkingLesson.Storyboards[parsed.SBID];
                // A copy of the current version is taken before the write, so OnStoryboardUpdated
                // receives the previous state.
                Storyboard oldSbCopy = oldSb == null ? null : (Storyboard)oldSb.Clone();

                // This tool only updates storyboards; an sbid not already in the working lesson is
                // an error.
                if (oldSb == null)
                {
                    var error = "Storyboard with sbid '" + parsed.SBID + "' does not exist in the current lesson.";
                    RegisterStoryboardUpdateFailure(parsed.SBID, error);
                    return JsonConvert.SerializeObject(new { ok = false, error = error });
                }

                // The type must match the existing one ignoring case, and null counts as empty.
                if (!string.Equals(oldSb.SBType ?? "", parsed.SBType ?? "", StringComparison.OrdinalIgnoreCase))
                {
                    var error = "Storyboard type cannot change for sbid '" + parsed.SBID + "'. Existing='" + oldSb.SBType + "', New='" + parsed.SBType + "'.";
                    RegisterStoryboardUpdateFailure(parsed.SBID, error);
                    return JsonConvert.SerializeObject(new { ok = false, error = error });
                }

                // The catch at the end of this method also catches this exception, so the model
                // gets ok=false with the read-only message.
                if (!StateData.CanEditLesson)
                    throw new OperationCanceledException("The lesson is read-only.");

                // Writes the parsed storyboard into the working lesson; its sbid was confirmed to
                // exist there and its type to be unchanged.
                _toolWorkingLesson.Storyboards.Add(parsed);

                // Records that a storyboard was changed.
                _toolUpdatedAnyStoryboard = true;

                var createdTitle = parsed.Title ?? "";
                var createdLabel = parsed.Identifier ?? "";

                // Partial results register as a partial success with a review note; clean ones
                // register as a full success.
                if (keepPartialAfterDuplicateSchemaFailure)
                {
                    var message = "Lesson '" + lessonDisplayTitle + "': storyboard '" + createdTitle + "' contained generated content that could not be fully read. Impression applied the recoverable content; review this storyboard before publishing.";
                    ReportBusy(message);
                    RegisterStoryboardPartialSuccess(parsed.SBID, message);
                }
                else
                {
                    ReportBusy("Storyboard: " + createdTitle + " (" + createdLabel + ") created.");
                    RegisterStoryboardUpdateSuccess(parsed.SBID);
                }

                // Called after registration, passing the previous copy.
                OnStoryboardUpdated(parsed.SBID, oldSbCopy);

                return keepPartialAfterDuplicateSchemaFailure
                    ? JsonConvert.SerializeObject(new { ok = true, partialSuccess = true })
                    : JsonConvert.SerializeObject(new { ok = true });
            }
            catch (Exception ex)
            {
                // Any exception not handled above, including the read-only one, becomes a failure
                // that names the storyboard when its sbid is already known.
                var error = ex.Message;
                RegisterStoryboardUpdateFailure(identityBeforeParse, error);
                ReportBusy("Storyboard parse failed.");
                return JsonConvert.SerializeObject(new { ok = false, error = error });
            }
        }
    }
}
