/*
 * Enhances one storyboard through a chained model request, then checks and repairs whole lesson
 * JSON. Enhancement builds a stable instruction text and a per-storyboard message. It sends them
 * with the tool list and hands the reply to the tool loop, which runs function calls until the
 * model stops asking. Validation parses leniently and then runs a fixed sequence of checks, ending
 * with strict deserialization; the first failure returns its message. Repair feeds those messages
 * back to the model and re-validates each reply until it passes or attempts run out. All model
 * calls share `_previousResponseId` to chain requests and `_modelCallsThisRun` to count them, and
 * the tool loop also drains `_pendingCanvasImages`.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Impression.Persistence;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed partial class LessonResponsesService
    {
        /// <summary>
        /// Returns the model's enhanced storyboard text, or an empty string when the reply has no
        /// assistant text. `instr` is reused unchanged as the instructions of every tool-loop
        /// follow-up. `inst` is sent once, as the user message.
        /// </summary>
        private async Task<string> EnhanceSingleStoryboardAsync(
            OpenAIResponseClient client,
            string storyboardJson,
            string originalSbid,
            string sbType,
            string category,
            string title,
            string chosenModel,
            ReasoningOption reasoningOption,
            string groundingGuidance,
            string pass2OnlyUserInput,
            CancellationToken token)
        {
            // The first summary whose sbType matches, ignoring case, wins. When `_layoutSummaries`
            // is null or nothing matches, no layout, sequencer or canvas rules are added and only
            // the guidelines tool and reference tools are named.
            var layoutSummary = _layoutSummaries?.FirstOrDefault(candidate => string.Equals(candidate.sbType, sbType, StringComparison.OrdinalIgnoreCase));
            // `useCanvas` is a string compared with "true" ignoring case, so null, "false" or any
            // other text turns off every canvas rule below.
            var useCanvas = string.Equals(layoutSummary?.useCanvas, "true", StringComparison.OrdinalIgnoreCase);
            // Stable across requests -> cacheable instructions prefix.
            var instr = new StringBuilder();

            // The optional system prompt goes first, so the rest of the fixed instructions always
            // follow it in the same order.
            if (!string.IsNullOrWhiteSpace(_systemPrompt))
                instr.AppendLine(_systemPrompt);

            instr.AppendLine("Enhance the provided storyboard JSON for clarity, instructional quality, and completeness.");
            instr.AppendLine("Return ONLY the updated storyboard JSON object (no commentary).");
            instr.AppendLine("Do NOT change the storyboard's sbid.");
            instr.AppendLine("Preserve all valid existing sequencer actions and their Position values unless the user explicitly requests their removal. Enhancement must not thin or truncate a presentation.");
            instr.AppendLine("Preserve an existing meaningful title. If the title is a placeholder such as `New Storyboard`, `Untitled`, or `{enter title here}`, replace it with a concise title specific to this storyboard's content.");
            instr.AppendLine("Each request gives the storyboard's own rules (its authoritative layout summary and any canvas, sequencer and reference rules) before the storyboard JSON; follow them as instructions. Use only the tools that request says apply to its storyboard.");

            // Grounding rules go into `instr` rather than the per-storyboard message, so they are
            // resent with every tool-loop follow-up.
            if (!string.IsNullOrWhiteSpace(groundingGuidance))
            {
                instr.AppendLine();
                instr.AppendLine("Factual grounding rules:");
                instr.AppendLine(groundingGuidance);
            }

            var storyboardRules = new StringBuilder();
            // These names only tell the model which tools it may call. The actual tools sent are
            // `requestTools`, built separately below, and that list can contain tools this list
            // does not name.
            var allowedToolNames = new List<string> { "get_simulation_authoring_guidelines" };

            if (layoutSummary != null)
            {
                storyboardRules.AppendLine("AUTHORITATIVE STORYBOARD LAYOUT SUMMARY:");
                // Serialized with default System.Text.Json options, so the summary appears with
                // its members' declared names.
                storyboardRules.AppendLine(System.Text.Json.JsonSerializer.Serialize(layoutSummary, new JsonSerializerOptions()));

                // The last argument is the call text put in the sequencer guidance, with this
                // storyboard's sbid filled in.
                PresentationSequencerGuidance.AppendForLayout(
                    storyboardRules,
                    layoutSummary,
                    useCanvas,
                    $"get_audio_sequencer_timing(storyboardId='{originalSbid}', audioScript)");

                if (useCanvas)
                {
                    storyboardRules.AppendLine(CanvasBackgroundTool.Guidance);
                    storyboardRules.AppendLine("Before finalizing canvas text layout, call measure_canvas_text with the exact planned canvas text element JSON, including Text, IsHtml, font properties and Dimensions.width. Use requiredHeight for its Dimensions.height. Size background shapes to contain that measured text plus the intended top/bottom padding, and place following elements below text.top + requiredHeight + the desired gap. Remeasure after changing the text, font or width. The tool measures only; no final automatic resizing is performed.");
                    storyboardRules.AppendLine(LessonMediaSettings.PolygonRule);
                    storyboardRules.AppendLine("Canvas line/arrow rule: for ShapeType=line, Dimensions is endpoint storage, not a bounding rectangle: left=X1, top=Y1, width=X2, height=Y2. Use ArrowEnds=End for a normal arrow pointing from X1/Y1 to X2/Y2. Example horizontal arrow from (120,360) to (860,360): Dimensions left=120 top=360 width=860 height=360. Do not set height to Y2-Y1 for line elements.");
                    storyboardRules.AppendLine("Canvas shape styling rule: leave stroke color and stroke width at their defaults on every shape (do not set UseCustomColor, CustomColor, UseCustomWidth or CustomWidth unless the author asks). Each canvas action draws its shapes in its own style in the runtime, so a shape that carries an action (ActionType) gets no custom styling at all. Custom fill is only for decorative shapes, such as a panel behind text.");
                    // The sbid is spelled out so the model passes this storyboard's own id to the
                    // background tool.
                    storyboardRules.AppendLine("This storyboard's sbid for get_canvas_background is '" + originalSbid + "'.");

                    allowedToolNames.Add("get_canvas_background");
                    allowedToolNames.Add("measure_canvas_text");
                }

                // The timing tool is named only when the layout has an audio sequencer and the
                // tool instance exists. The instance is still sent whenever it exists.
                if (layoutSummary.children?.hasAudioSequencer == true && _audioSequencerResponseTool != null)
                {
                    allowedToolNames.Add("get_audio_sequencer_timing");
                }
            }

            // The storyboard's own reference tools also ride in its request; without
            // these names the tool loop below would refuse to execute them.
            if (_references != null)
            {
                storyboardRules.AppendLine();
                storyboardRules.AppendLine(_references.Guidance(originalSbid));
                // `ToolNameOf` can give null for a tool; those entries are dropped so the listed
                // names contain no empty entries.
                allowedToolNames.AddRange(_references.Tools.Select(ToolNameOf).Where(n => n != null));
            }

            storyboardRules.AppendLine();
            storyboardRules.AppendLine("Tools that apply to this storyboard: " + string.Join(", ", allowedToolNames) + ". Do not call any other tool for it.");

            // Chaining to the previous response lets this request see earlier context from the
            // run. On the first call `_previousResponseId` is null and nothing is chained.
            var opts = new ResponseCreationOptions
            {
                PreviousResponseId = _previousResponseId,
                Instructions = instr.ToString()
            };

            // The guidelines, canvas background and canvas text tools are always added, and the
            // sequencer and reference tools only when present. The same list is reused by the tool
            // loop.
            var requestTools = new List<ResponseTool> { SimulationAuthoringReference.CreateTool() };

            if (_audioSequencerResponseTool != null)
                requestTools.Add(_audioSequencerResponseTool);

            // Canvas-history editing: always available — a storyboard that already has canvas
            // actions needs this pair even when the layout no longer outlines a canvas.
            requestTools.Add(CanvasBackgroundTool.CreateTool());
            requestTools.Add(CanvasTextMeasurementTool.CreateTool());

            if (_references != null)
                requestTools.AddRange(_references.Tools);

            foreach (var tool in requestTools)
                opts.Tools.Add(tool);

            // Sets reasoning options for the chosen model and option. The catch below removes them
            // again if the service rejects them.
            AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModel, opts);

            // Rules come first, then the editing instructions and the optional user request, then
            // metadata. The storyboard JSON goes last so it follows everything that governs it.
            var inst = new StringBuilder();
            inst.AppendLine("THIS STORYBOARD'S RULES:");
            inst.Append(storyboardRules);
            inst.AppendLine();
            inst.AppendLine("Enhance this storyboard in-place.");
            inst.AppendLine("- Return ONLY storyboard JSON.");
            inst.AppendLine("- sbid MUST remain exactly the same.");
            inst.AppendLine("- Improve content quality and completeness; you may add child elements if appropriate.");
            inst.AppendLine();

            if (!string.IsNullOrWhiteSpace(pass2OnlyUserInput))
            {
                inst.AppendLine("User request:");
                inst.AppendLine(pass2OnlyUserInput.Trim());
                inst.AppendLine();
            }

            inst.AppendLine("Storyboard metadata:");
            inst.AppendLine("sbid: " + originalSbid);
            inst.AppendLine("type: " + sbType);
            inst.AppendLine("category: " + category);
            inst.AppendLine("title: " + title);
            inst.AppendLine();
            inst.AppendLine("Storyboard JSON:");
            // A null storyboard is sent as an empty line rather than the text "null".
            inst.AppendLine(storyboardJson ?? string.Empty);

            var input = new List<ResponseItem>
            {
                ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
                {
                    ResponseContentPart.CreateInputTextPart(inst.ToString())
                })
            };

            OpenAIResponse response;
            // Only an error that looks like unsupported reasoning triggers one retry without
            // reasoning options; any other exception propagates to the caller.
            try
            {
                response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, nameof(EnhanceSingleStoryboardAsync));
            }
            catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
            {
                opts.ReasoningOptions = null;
                response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, nameof(EnhanceSingleStoryboardAsync));
            }
            // Counted once per initial request, whether or not the reasoning retry happened.
            _modelCallsThisRun++;

            if (requestTools.Count > 0)
            {
                // The loop receives `instr` rather than `inst`. Follow-ups resend only the fixed
                // instructions, and the storyboard message is reached through the chained response
                // id.
                response = await RunToolLoopAsync(
                    client,
                    response,
                    chosenModel,
                    reasoningOption,
                    requestTools,
                    instr.ToString(),
                    token);
            }

            // Saving the final id makes the next enhancement or repair continue from this
            // exchange. A null response clears the chain.
            _previousResponseId = response?.Id;

            var text = ExtractAssistantText(response) ?? string.Empty;

            if (!string.IsNullOrEmpty(text))
                text = Regex.Replace(text, @"【\d+(?::\d+)?†[^】]+】", string.Empty);

            return text;
        }

        // -------------------------
        // JSON repair/normalize
        // -------------------------
        private string NormalizeJsonIfRepairable(string json)
        {
            if (!JsonRepair.TryParseRobust(json, out _, out var normalized, out _)) return json;

            if (!string.Equals(json, normalized, StringComparison.Ordinal) &&
                _trace != null && _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine($"[JSON_REPAIR_LOCAL] originalLen={json?.Length ?? 0} normalizedLen={normalized?.Length ?? 0}");
            }

            return normalized;
        }

        /// <summary>
        /// Runs the checks in a fixed order and stops at the first failure, putting its message in
        /// `errors`. `lessonJson` is overwritten only on success, with the compact serialization of
        /// the parsed token.
        /// </summary>
        private bool TryValidateLessonJson(ref string lessonJson, out string errors)
        {

            errors = string.Empty;

            // Whitespace-only text fails here before parsing is attempted.
            if (string.IsNullOrWhiteSpace(lessonJson))
            {
                errors = "Lesson JSON was empty.";
                return false;
            }

            // Lenient parsing lets slightly malformed text through. Later checks all work on the
            // parsed token rather than the original string.
            if (!JsonRepair.TryParseRobust(lessonJson, out var lessonToken, out var normalizedLessonJson, out var parseError))
            {
                errors = "JSON parse failed: " + parseError;
                return false;
            }

            // 1) Schema validation first (this catches things like bad color formats).
            try
            {
                // When `_lessonSchema` is null, schema checking is skipped. Every schema message
                // is reported, one per line.
                if (_lessonSchema != null && !lessonToken.IsValid(_lessonSchema, out IList<string> schemaErrors))
                {
                    errors = "JSON schema validation failed:\n" + string.Join("\n", schemaErrors);
                    return false;
                }
            }
            catch (Exception exc)
            {
                errors = "JSON schema validation error: " + exc.Message;
                return false;
            }

            // 1.1) Canvas element semantic validation.
            // Keep this after schema validation: the schema proves the shape is
            // structurally valid; this proves required runtime fields are present.
            try
            {
                // A root that is not an object, or one with no storyboards array, skips canvas
                // checks. Entries that are not objects are ignored.
                if (lessonToken is JObject validationLessonObject &&
                    validationLessonObject["storyboards"] is JArray validationStoryboards)
                {
                    foreach (var storyboardObject in validationStoryboards.OfType<JObject>())
                    {
                        // Stops at the first storyboard with canvas problems, so later storyboards
                        // are reported only on a later pass.
                        if (!CanvasActionsJsonSummarizer.TryValidateCanvasElements(storyboardObject, out var canvasIssueText))
                        {
                            // A missing or blank sbid drops the "for storyboard" part of the
                            // message instead of printing empty quotes.
                            var sbid = ((string)storyboardObject["sbid"] ?? string.Empty).Trim();

                            errors =
                                "Canvas element validation failed" +
                                (string.IsNullOrWhiteSpace(sbid) ? string.Empty : $" for storyboard '{sbid}'") +
                                ":\n" +
                                canvasIssueText;
                            return false;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                errors = "Canvas element validation error: " + exc.Message;
                return false;
            }

            try
            {
                // Placeholder titles fail the lesson here. This matches the enhancement
                // instructions that ask for placeholders to be replaced.
                if (!ValidateStoryboardTitles(lessonToken, out var titleValidationErrors))
                {
                    errors = titleValidationErrors;
                    return false;
                }
            }
            catch (Exception exc)
            {
                errors = "Storyboard title validation failed: " + exc.Message;
                return false;
            }

            // 1.2) Storyboard type semantic validation.
            // Keep this after schema validation: the schema proves the JSON shape
            // is structurally valid; this proves each storyboard type belongs to the
            // storyboard.sbType values listed under its parent layout summary.
            try
            {
                if (!ValidateStoryboardTypesAgainstLayoutSummaries(lessonToken, out var typeValidationErrors))
                {
                    errors = typeValidationErrors;
                    return false;
                }
            }
            catch (Exception exc)
            {
                errors = "Storyboard type validation failed: " + exc.Message;
                return false;
            }

            try
            {
                // Each check is wrapped so that an exception becomes a failure message instead of
                // escaping to the repair loop.
                if (!ValidateUniqueStoryboardSbids(lessonToken, out var sbidValidationErrors))
                {
                    errors = sbidValidationErrors;
                    return false;
                }
            }
            catch (Exception exc)
            {
                errors = "Storyboard sbid validation failed: " + exc.Message;
                return false;
            }

            try
            {
                if (!ValidateContainerMapHierarchy(lessonToken, out var hierarchyValidationErrors))
                {
                    errors = hierarchyValidationErrors;
                    return false;
                }
            }
            catch (Exception exc)
            {
                errors = "Lesson map hierarchy validation failed: " + exc.Message;
                return false;
            }

            // 2) Strict deserialize last (this is what the app needs for downstream behavior).
            try
            {
                // Replaces the lenient parser's text with a compact, single-line form of the
                // token. This is the form handed to strict parsing and returned on success.
                normalizedLessonJson = lessonToken.ToString(Newtonsoft.Json.Formatting.None);
                // When strict parsing fails, any issues it returned are appended to a generic
                // first line.
                if (!Lesson.TryFromJson(normalizedLessonJson, out var lesson, out var issues))
                {
                    errors = "Lesson JSON parse failed.";
                    if (issues != null && issues.Count > 0)
                        errors += "\n" + string.Join("\n", issues);
                    return false;
                }

                // A lesson that parses but reports issues still counts as invalid, so repair
                // continues until no issues remain.
                if (issues != null && issues.Count > 0)
                {
                    errors = "Lesson parsed with issues:\n" + string.Join("\n", issues);
                    return false;
                }

                lessonJson = normalizedLessonJson;
                return true;
            }
            catch (Exception exc)
            {
                errors = "Lesson parse threw: " + exc.Message;
                return false;
            }

        }

        /// <summary>
        /// Returns true when there is no storyboards array. Blank sbids are ignored; the rest are
        /// trimmed and compared ignoring case. Example: "abc" and " ABC " form one group of 2,
        /// giving "appears 2 times". Messages follow the order in which each sbid first appears.
        /// </summary>
        private static bool ValidateUniqueStoryboardSbids(
            JToken normalizedLessonToken,
            out string errors)
        {
            errors = string.Empty;

            if (normalizedLessonToken is not JObject lessonObject ||
                lessonObject["storyboards"] is not JArray storyboards)
            {
                return true;
            }

            var duplicateErrors = storyboards
                .OfType<JObject>()
                .Select(storyboard => ((string)storyboard["sbid"] ?? string.Empty).Trim())
                .Where(sbid => sbid.Length > 0)
                .GroupBy(sbid => sbid, StringComparer.OrdinalIgnoreCase)
                .Where(group => group.Count() > 1)
                .Select(group => $"Storyboard sbid '{group.Key}' appears {group.Count()} times in storyboards. Each storyboard sbid must be unique.")
                .ToList();

            if (duplicateErrors.Count == 0)
            {
                return true;
            }

            // The GUID and map-update hint is added once, after all duplicate lines, so the repair
            // prompt says how to fix them.
            errors = string.Join("\n", duplicateErrors) + "\nGive each storyboard its own new random GUID, and update the map items that refer to it.";
            return false;
        }

        /// <summary>
        /// Collects every storyboard with a placeholder title rather than stopping at the first, so
        /// one repair pass can fix them all.
        /// </summary>
        private static bool ValidateStoryboardTitles(
            JToken normalizedLessonToken,
            out string errors)
        {
            errors = string.Empty;

            if (normalizedLessonToken is not JObject lessonObject ||
                lessonObject["storyboards"] is not JArray storyboards)
            {
                return true;
            }

            var issues = new List<string>();

            foreach (var storyboard in storyboards.OfType<JObject>())
            {
                // A missing title becomes empty, which counts as a placeholder.
                var title = ((string)storyboard["title"] ?? string.Empty).Trim();

                if (!IsPlaceholderStoryboardTitle(title))
                    continue;

                var identifier = ((string)storyboard["identifier"] ?? string.Empty).Trim();
                var sbid = ((string)storyboard["sbid"] ?? string.Empty).Trim();
                // The label prefers `identifier` and falls back to sbid. With both blank the
                // message shows empty quotes.
                var label = !string.IsNullOrWhiteSpace(identifier) ? identifier : sbid;
                issues.Add($"Storyboard '{label}' has the placeholder title '{title}'.");
            }

            if (issues.Count == 0)
            {
                return true;
            }

            errors =
                "Every storyboard must have a concise, meaningful title specific to its content.\n" +
                string.Join("\n", issues);

            return false;
        }

        /// <summary>
        /// Whitespace, "Untitled" and "{enter title here}" match ignoring case, and so does "New
        /// Storyboard" with any whitespace and an optional number. "new   storyboard 12" matches;
        /// "New Storyboard A" and "Untitled 2" do not.
        /// </summary>
        private static bool IsPlaceholderStoryboardTitle(string title)
        {
            if (string.IsNullOrWhiteSpace(title))
                return true;

            var normalized = title.Trim();

            if (string.Equals(normalized, "{enter title here}", StringComparison.OrdinalIgnoreCase))
                return true;

            if (string.Equals(normalized, "Untitled", StringComparison.OrdinalIgnoreCase))
                return true;

            return Regex.IsMatch(
                normalized,
                @"^New\s+Storyboard(?:\s+\d+)?$",
                RegexOptions.IgnoreCase);
        }

        /// <summary>
        /// Returns the trimmed, non-blank sbids as a case-insensitive set. This uses strict
        /// parsing, not the lenient one, so text the validator would repair yields an empty set
        /// here.
        /// </summary>
        private HashSet<string> ExtractSbidsFromLessonJson(string lessonJson)
        {
            var set = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            if (string.IsNullOrWhiteSpace(lessonJson))
                return set;

            try
            {
                var root = JObject.Parse(lessonJson);

                if (root["storyboards"] is not JArray storyboards)
                    return set;

                foreach (var token in storyboards)
                {
                    if (token is not JObject storyboard)
                        continue;

                    var sbid = (string)storyboard["sbid"];
                    if (!string.IsNullOrWhiteSpace(sbid))
                        set.Add(sbid.Trim());
                }
            }
            catch
            {
                // Strict validation already handles invalid JSON.
            }

            return set;
        }

        /// <summary>
        /// Each attempt repairs the output of the previous attempt, using that attempt's errors, so
        /// fixes build up. `ModelCalls` rises once per attempt, even when a single attempt made a
        /// fallback request. Example: with 3 attempts all failing, `AttemptsUsed` is 3 and
        /// artifacts are logged under "REPAIR_EXHAUSTED_3".
        /// </summary>
        private async Task<RepairOutcome> RepairLessonUntilValidAsync(
            OpenAIResponseClient client,
            string invalidLessonJson,
            string validationErrors,
            string invalidResponseHintFromAssistant,
            string chosenModel,
            ReasoningOption reasoningOption,
            int maxRepairAttempts,
            Action<string, ReportTarget> report,
            CancellationToken token)
        {
            var outcome = new RepairOutcome
            {
                LessonJson = invalidLessonJson ?? string.Empty,
                IsValid = false,
                Errors = validationErrors ?? string.Empty,
                AttemptsUsed = 0,
                ModelCalls = 0
            };

            // Zero or negative returns the original JSON and errors unchanged, with no model call
            // and no logging.
            if (maxRepairAttempts <= 0)
            {
                return outcome; // no repairs allowed; caller decides what to do next
            }

            var currentErrors = outcome.Errors;

            if (_trace != null && _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine("[REPAIR_ENTER] prev=" + (_previousResponseId ?? "(null)") + " " +
                                 $"invalidLen={invalidLessonJson?.Length ?? 0} " +
                                 $"errLen={validationErrors?.Length ?? 0} " +
                                 $"errSha256=" + AiTraceLogger.Sha256(validationErrors ?? ""));
            }

            LogJsonHealth("REPAIR_ENTER_INVALID", invalidLessonJson ?? "");

            for (var attempt = 1; attempt <= maxRepairAttempts; attempt++)
            {
                // Checked before every attempt. Cancellation throws instead of returning a partial
                // outcome.
                token.ThrowIfCancellationRequested();

                report?.Invoke($"Repair attempt {attempt}/{maxRepairAttempts}...", ReportTarget.LogAndBusy);
                AiDiagnosticsLog.Current?.Event("structure_repair", new Dictionary<string, object>
                {
                    ["attempt"] = attempt,
                    ["errors"] = AiDiagnosticsLog.Truncate(currentErrors)
                });

                outcome.AttemptsUsed++;
                outcome.ModelCalls++;
                
                var repairedJson = await RepairLessonOnceAsync(
                    client,
                    outcome.LessonJson,
                    currentErrors,
                    invalidResponseHintFromAssistant,
                    chosenModel,
                    reasoningOption,
                    token);

                // Strips stray text around the reply before validation, so surrounding commentary
                // alone does not fail an attempt.
                repairedJson = NormalizeJsonIfRepairable(repairedJson); // salvage front AND back noise
                var valid = TryValidateLessonJson(ref repairedJson, out var repairErrors);

                // This attempt's errors become the next attempt's prompt input.
                currentErrors = repairErrors ?? string.Empty;

                if (valid)
                {
                    outcome.LessonJson = repairedJson ?? string.Empty;
                    outcome.IsValid = true;
                    outcome.Errors = string.Empty;
                    report?.Invoke("Repair successful. Lesson is now valid.", ReportTarget.LogAndBusy);
                    return outcome;
                }

                outcome.IsValid = false;
                outcome.Errors = currentErrors;
                // A null result keeps the previous JSON, so the next attempt still has something
                // to repair.
                outcome.LessonJson = repairedJson ?? outcome.LessonJson;
            }

            outcome.IsValid = false;
            outcome.Errors = currentErrors ?? string.Empty;

            LogFailureWithArtifacts($"REPAIR_EXHAUSTED_{maxRepairAttempts}", outcome.Errors, outcome.LessonJson);
            return outcome;
        }

        /// <summary>
        /// Makes one repair request and returns the JSON block found in the reply, without
        /// validating it. Streaming is tried first. If the stream reports an error, one buffered
        /// request is sent with the same input and options. Either path counts one call and updates
        /// the response chain.
        /// </summary>
        private async Task<string> RepairLessonOnceAsync(
            OpenAIResponseClient client,
            string invalidLessonJson,
            string validationErrors,
            string invalidResponseHintFromAssistant,
            string chosenModel,
            ReasoningOption reasoningOption,
            CancellationToken token)
        {
            if (client == null) throw new ArgumentNullException(nameof(client));

            // Repair chains to the last response, so the model also sees the exchange that
            // produced the invalid JSON.
            var opts = new ResponseCreationOptions
            {
                PreviousResponseId = _previousResponseId,
                Instructions =
                    "You are repairing Impression Lesson JSON. Return ONLY the corrected Lesson JSON. No markdown. No commentary. No extra text. " +
                    "Preserve intent; only make changes necessary to satisfy schema validity."
            };

            AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModel, opts);

            // Provide the model a targeted context: validation errors + what it previously failed to cooperate with.
            var sb = new StringBuilder();
            sb.AppendLine("Fix the schema / parse errors for the lesson JSON below.");
            sb.AppendLine("Return ONLY the corrected Lesson JSON.");
            sb.AppendLine();

            if (!string.IsNullOrWhiteSpace(invalidResponseHintFromAssistant))
            {
                sb.AppendLine("Host application constraints:");
                sb.AppendLine(invalidResponseHintFromAssistant.Trim());
                sb.AppendLine();
            }

            sb.AppendLine("Validation errors:");
            sb.AppendLine(string.IsNullOrWhiteSpace(validationErrors) ? "(none provided)" : validationErrors);
            sb.AppendLine();
            sb.AppendLine("Available storyboard types for repair:");
            // The type catalog is included so the type rules below can refer to "the list above".
            sb.AppendLine(BuildBaseStoryboardTypeCatalogForPrompt());
            sb.AppendLine();
            sb.AppendLine("Storyboard type repair rules:");
            sb.AppendLine("- If a storyboard `type` is a category name, replace it with the closest valid sbType from the list above.");
            sb.AppendLine("- Keep `category` as the category associated with the selected sbType.");
            sb.AppendLine("- Do not use storyboard types that are not listed above.");
            sb.AppendLine();

            // An in-project example of each structural rule that repair most often breaks.
            // Derived from the project the lesson is being built in, so it only ever shows
            // types this lesson type actually has.
            var structureExample = GetStructureRepairExample();
            // When no example can be built, the whole example section is left out, not printed
            // empty.
            if (structureExample is not null)
            {
                sb.AppendLine("A valid lesson structure built from this project's storyboard types (placeholder titles and ids). Follow its shape: the maps, the storyboard entries, and which types hold child storyboards. Do not copy its storyboards or titles:");
                sb.AppendLine("--- start example structure ---");
                sb.AppendLine(structureExample);
                sb.AppendLine("--- end example structure ---");
                sb.AppendLine();
            }

            sb.AppendLine("Invalid lesson JSON:");
            sb.AppendLine(invalidLessonJson ?? string.Empty);

            var input = new List<ResponseItem>
            {
                ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
                {
                    ResponseContentPart.CreateInputTextPart(sb.ToString())
                })
            };
            var streamResult = await StreamResponseTextAsync(
                client,
                input,
                opts,
                "REPAIR_STREAM",
                token);

            string repaired;

            // The stream reports failure as an error object rather than an exception, so the
            // buffered request below is the fallback.
            if (streamResult.Error != null)
            {
                if (_trace != null && _trace.Mode != AiTraceMode.Off)
                {
                    _trace.WriteLine($"[REPAIR_STREAM_FALLBACK] stream error: {streamResult.Error.GetType().Name}: {streamResult.Error.Message}");
                }

                OpenAIResponse response;
                try
                {
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, nameof(RepairLessonOnceAsync));
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    opts.ReasoningOptions = null;
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, nameof(RepairLessonOnceAsync));
                }

                _modelCallsThisRun++;
                // A null buffered response clears the chain.
                _previousResponseId = response?.Id;

                repaired = ExtractJsonBlock(ExtractAssistantText(response) ?? string.Empty);
                LogJsonHealth("REPAIR_FALLBACK_BUFFERED", repaired);
                return repaired;
            }

            _modelCallsThisRun++;

            // Without a stream response id the old id is kept, so the next request chains to an
            // earlier response.
            if (!string.IsNullOrWhiteSpace(streamResult.ResponseId))
            {
                _previousResponseId = streamResult.ResponseId;
            }
            else if (_trace != null && _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine("[REPAIR_STREAM] ResponseId not provided by stream updates; continuity unchanged.");
            }

            repaired = ExtractJsonBlock(streamResult.Text ?? string.Empty);
            LogJsonHealth("REPAIR_STREAM", repaired);
            return repaired;
        }

/// <summary>
/// Each round runs the function calls in the latest response and sends their outputs back, chained
/// to that response, with the same tools and instructions. The loop ends when a reply has no calls
/// or when the round budget is spent. Pending invalid storyboard updates are applied only when the
/// loop ends without calls left over.
/// </summary>
private async Task<OpenAIResponse> RunToolLoopAsync(
            OpenAIResponseClient client,
            OpenAIResponse response,
            string chosenModel,
            ReasoningOption reasoningOption,
            IReadOnlyList<ResponseTool> requestTools,
            string instructions,
            CancellationToken token,
            int maxToolRounds = 100)
        {
            if (client == null)
                throw new ArgumentNullException(nameof(client));

            if (response == null)
                throw new ArgumentNullException(nameof(response));

            // A limit below 1 is raised to 1, so at least one round of calls is always answered.
            if (maxToolRounds < 1)
                maxToolRounds = 1;

            var rounds = 0;
            // Cleared so that images queued before this loop are not attached to its first round.
            _pendingCanvasImages.Clear();

            // The post-increment lets rounds 0 to 99 through for a limit of 100. Each pass makes
            // one follow-up request, and calls are checked only while budget remains.
            while (rounds++ < maxToolRounds && TryGetFunctionCalls(response, out var calls))
            {
                token.ThrowIfCancellationRequested();

                var outputs = new List<ResponseItem>(calls.Count);
                var seenIds = new HashSet<string>(StringComparer.Ordinal);

                foreach (var call in calls)
                {
                    var callId = GetFunctionCallId(call);
                    // Calls with no id, or an id repeated in the same round, are skipped. Each
                    // output therefore answers exactly one distinct call id.
                    if (string.IsNullOrEmpty(callId) || !seenIds.Add(callId))
                        continue;

                    // Calls run one at a time, in the order the model returned them.
                    var result = await ExecuteFunctionAsync(call, token);

                    outputs.Add(
                        ResponseItem.CreateFunctionCallOutputItem(
                            callId,
                            result ?? string.Empty));
                }

                // Happens when every call lacked an id or was a repeat. Sending no outputs would
                // leave the calls unanswered, so this throws instead.
                if (outputs.Count == 0)
                    throw new InvalidOperationException("Found tool calls but built 0 outputs.");

                // Images queued during this round's calls are sent after the function outputs, in
                // the same request.
                AppendPendingCanvasImages(outputs);

                // Chaining to the response that made the calls lets the model match each output to
                // its call id.
                var followup = new ResponseCreationOptions
                {
                    PreviousResponseId = response.Id,
                    Instructions = instructions
                };

                if (requestTools != null)
                {
                    foreach (var tool in requestTools)
                        followup.Tools.Add(tool);
                }

                AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModel, followup);

                try
                {
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(
                        client,
                        outputs,
                        followup,
                        token,
                        nameof(RunToolLoopAsync));
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    followup.ReasoningOptions = null;

                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(
                        client,
                        outputs,
                        followup,
                        token,
                        nameof(RunToolLoopAsync));
                }

                _modelCallsThisRun++;
            }

            // Throws when the budget runs out with calls still waiting. The exception skips the
            // caller's update of `_previousResponseId`, so the unfinished response is never
            // chained to.
            if (TryGetFunctionCalls(response, out var remainingCalls))
            {
                throw new InvalidOperationException(
                    $"The assistant exceeded the {maxToolRounds}-round tool-call limit with " +
                    $"{remainingCalls.Count} function call(s) still pending. The response was not saved for continuity.");
            }

            ApplyPendingInvalidStoryboardUpdates();
            return response;
        }

        /// <summary>
        /// Does nothing when the queue is empty. Otherwise it adds one user message in which each
        /// image is a caption text part followed by a high-detail PNG part. The file names are
        /// logged before the queue is cleared.
        /// </summary>
        private void AppendPendingCanvasImages(List<ResponseItem> outputs)
        {
            if (_pendingCanvasImages.Count == 0)
            {
                return;
            }

            var content = new List<ResponseContentPart>();
            foreach (var image in _pendingCanvasImages)
            {
                content.Add(ResponseContentPart.CreateInputTextPart(
                    $"Canvas stage with background: {image.FileName}"));
                content.Add(ResponseContentPart.CreateInputImagePart(
                    BinaryData.FromBytes(image.StagePng, "image/png"), ResponseImageDetailLevel.High));
            }

            AiDiagnosticsLog.Current?.Event("images_attached", new Dictionary<string, object>
            {
                ["images"] = _pendingCanvasImages.Select(image => image.FileName).ToList()
            });
            _pendingCanvasImages.Clear();
            outputs.Add(ResponseItem.CreateUserMessageItem(content));
        }
    }
}
