/*
 * Turns a user's instruction into a validated storyboard JSON object through a Responses-API
 * conversation that can call functions. SendMessageAsync builds one user turn from the layout
 * summaries, the base storyboard, attachments and reference guidance, and sends it with
 * per-request instructions and tools. RunToolLoopAsync then answers function calls until the model
 * stops making them. The reply is cut down to a JSON object and checked by
 * TryValidateStoryboardJson. A failed check gets one schema-repair turn, and missing required
 * common properties get up to two follow-up turns. The last response id for each storyboard is
 * kept in a capped LRU list so later turns continue the same conversation, and InitializeAsync
 * must run first to set the system prompt and the common layout.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Threading;
using System.IO;
using System.Text.Json;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using OpenAI.Files;
using OpenAI.Responses;
using Impression.Persistence;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Fields such as _storyboardLayoutSummary, _currentReferences and _pendingCanvasImages are
    /// overwritten at the start of each SendMessageCoreAsync call. The tool handlers read them
    /// during that call, so each request depends on the state its own call set up.
    /// </summary>
    public sealed class StoryboardResponsesService
    {
        /// <summary>
        /// One client is kept per model or deployment name, and names that differ only in case
        /// share a client. The constructor stores the default client here, and
        /// GetResponsesClientCached adds the others on first use.
        /// </summary>
        private readonly Dictionary<string, OpenAIResponseClient> _responsesByKey =
            new Dictionary<string, OpenAIResponseClient>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// The session gives the default model name and creates the response clients. The
        /// constructor also passes it to the audio, video and canvas background tools.
        /// </summary>
        private readonly IAiSession _session;

        // keep your system prompt, storyboard + common layout storage, conversation cache, etc.
        private string _systemPrompt = string.Empty;
        /// <summary>
        /// Static, so every instance shares the parsed schema. GetStoryboardSchema loads it lazily
        /// under _schemaLock, and it is used only when the host parser throws during validation.
        /// </summary>
        private static JSchema _sbSchema = null;
        /// <summary>
        /// Trimmed name used when a request passes a blank model. It is also the key of the first
        /// cached client.
        /// </summary>
        private string _defaultModelOrDeployment;
        /// <summary>
        /// Copied from the layout summary on each request, and empty when the layout XML gives no
        /// summary. It goes into the prompt, the diagnostics run and the example storyboard title.
        /// </summary>
        private string _sbType = string.Empty;

        /// <summary>
        /// Summary of the current storyboard type's layout, replaced on every request. Tool
        /// handlers, instruction building and most validators read it.
        /// </summary>
        private LayoutSummary _storyboardLayoutSummary;
        /// <summary>
        /// Raw layout XML kept next to the summary because RequiredFieldsValidator works from the
        /// XML and not from the summary.
        /// </summary>
        private string _storyboardLayoutXml;
        /// <summary>
        /// Set only by InitializeAsync. While it is null, get_common_layout_info returns an error
        /// object and no required common properties are listed or enforced.
        /// </summary>
        private CommonLayoutSummary _commonLayoutSummary;
        /// <summary>
        /// Cleared at the start of every send. It is set only when required common properties are
        /// still missing after the follow-up repair turns.
        /// </summary>
        private string _lastWarningText = string.Empty;
        /// <summary>
        /// Maps a storyboard id to the id of the last response kept for it. Whether an entry exists
        /// decides between a first turn, with layouts inlined, and a continued conversation.
        /// </summary>
        private readonly Dictionary<string, string> _prevResponseIdByStoryboard =
            new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Recency order of storyboard ids, most recent first. Eviction from its tail removes the
        /// matching response id, and Find walks the list, so the capacity is kept small.
        /// </summary>
        private readonly LinkedList<string> _lru = new LinkedList<string>();
        /// <summary>
        /// Default limit of 25 remembered storyboard conversations, enforced by
        /// PruneConversationCacheIfNeeded.
        /// </summary>
        private int _cacheCapacity = 25;
        /// <summary>
        /// Lesson whose conversations are in the cache. A different lesson id given to
        /// OnLessonChanged empties the whole cache.
        /// </summary>
        private string _activeLessonId = string.Empty;
        /// <summary>
        /// Reference tool session per storyboard id. GetReferenceSessionAsync reuses an entry while
        /// its DocumentKey matches a newly started session.
        /// </summary>
        private readonly Dictionary<string, ReferenceToolSession> _referenceSessions = new Dictionary<string, ReferenceToolSession>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Filled by the get_canvas_background handler during a tool round. RunToolLoopAsync sends
        /// these images as one extra user message with the next follow-up and then clears the list.
        /// </summary>
        private readonly List<CanvasBackgroundResult> _pendingCanvasImages = new List<CanvasBackgroundResult>();

        public int ConversationCacheCapacity
        {
            get => _cacheCapacity;
            // Values below 1 are raised to 1, so setting 0 keeps one conversation. The cache is
            // pruned at once, so lowering the capacity from 25 to 5 evicts the 20 least recent ids
            // right away.
            set
            {
                _cacheCapacity = Math.Max(1, value);
                PruneConversationCacheIfNeeded();
            }
        }

        /// <summary>
        /// Empty unless the last successful send kept a storyboard that still lacks required common
        /// properties.
        /// </summary>
        public string LastWarningText => _lastWarningText;

        /// <summary>
        /// Null when the last send had no reference session, because the start failed or returned
        /// nothing.
        /// </summary>
        public ReferenceUseReport LastReferences => _currentReferences?.Report;

        /// <summary>
        /// A blank model name falls back to the session default, and any other name is trimmed
        /// before it becomes the cache key. A null session throws before any client or tool is
        /// created.
        /// </summary>
        public StoryboardResponsesService(IAiSession session, string modelOrDeployment = null)
        {
            _session = session ?? throw new ArgumentNullException(nameof(session));
            _defaultModelOrDeployment = string.IsNullOrWhiteSpace(modelOrDeployment)
                ? _session.DefaultModelOrDeployment
                : modelOrDeployment.Trim();
            _responsesByKey[_defaultModelOrDeployment] = _session.GetResponsesClient(_defaultModelOrDeployment);

            // The handlers in ExecuteFunctionAsync use these tool instances, and they live as long
            // as this service.
            _audioSequencerTool = new AudioSequencerGenerationTool(_session);
            _canvasBackgroundTool = new CanvasBackgroundTool(_session);
            _videoSequencerTool = new VideoSequencerGenerationTool(_session);
            // The base tool list is built once per instance and never changed afterward.
            // Per-request tools go into a copy.
            // Optional reference tools are added per request.
            _baseTools = BuildTools();
        }

        /// <summary>
        /// Stores the common layout and builds the system prompt by placing the guidelines between
        /// fixed start and end lines. A second call replaces both. Until it runs, _systemPrompt is
        /// empty and BuildInstructionsForThisRequest leaves the prompt out.
        /// </summary>
        public Task InitializeAsync(string storyboardGuidelines, CommonLayoutSummary commonLayout, CancellationToken token)
        {
            _commonLayoutSummary = commonLayout;

            _systemPrompt =
    @"You are an instructional design assistant for an e-learning authoring tool.

Your job is to generate or modify a valid Storyboard JSON object for the Impression system, based on user input, layout metadata, and instructional guidelines.

📘 Storyboard Generation Guidelines:
" + storyboardGuidelines + @"
END Storyboard Generation Guidelines

Validation:
- The host application will validate your output by parsing it as a Storyboard JSON object.
- Your output MUST be parseable by the persistence framework (Storyboard.FromJson).

🛠️ Before generating, call:
- get_common_layout_info() for common/global properties that apply to all storyboard types.
- get_storyboard_layout_info() — Retrieves layout structure and metadata for the current storyboard type.
- get_example_storyboard_json() — Retrieves the example/template storyboard JSON to use as a structural guide, if available.
- if the storyboard has a category attribute of `question`, call get_question_specific_info() for question-specific remediation and feedback options.

🛠️ Call as needed:
- If user references lesson context, call get_current_lesson_storyboards_json() for lesson context.


📌 Instructions:
- Interpret the user's intent and apply it to the storyboard.
- Read meta/description fields in layout carefully.
- Follow the layout rules precisely.
- The goal is to modify the existing storyboard content. Do not change the storyboard identity.

🚫 Output Rules:
- Return ONLY a single storyboard JSON object (no outer wrappers).
- No markdown, no explanations, no comments.
- Do NOT change sbid (it is identity and must remain stable).
";

            // This simulation paragraph is appended for every storyboard type. The condition it
            // states is left to the model to apply from the storyboard type.
            _systemPrompt += Environment.NewLine +
                "When a storyboard type equals simulation or contains simulation (case-insensitive), you MUST call get_simulation_authoring_guidelines before creating or changing its content. " +
                "Also call it before authoring simulation Rules or InitialSequence. This tool teaches the language and architecture, not a particular model. " +
                "Retrieve the user's selected simulation model resource using the available reference/keyword/file-search tools. Use its simulationId, systems, exact property labels, types, access roles, behavior, constraints, and assets. " +
                "Do not infer a model contract from layout metadata or invent missing properties. Ask for missing model context before writing executable simulation code. For a system-specific task retrieve the relevant system plus dependencies and shared constraints.";

            return Task.CompletedTask;
        }


        /// <summary>
        /// A null id falls back to the storyboard currently held in StateData. The response id, the
        /// reference session and the LRU node are all removed, so the next send for that storyboard
        /// is a first turn and inlines both layouts again.
        /// </summary>
        public void FlushConversationForStoryboard(string storyboardId = null)
        {
            var id = storyboardId ?? StateData.Storyboard?.SBID;
            if (!string.IsNullOrEmpty(id))
            {
                _prevResponseIdByStoryboard.Remove(id);
                _referenceSessions.Remove(id);

                var node = _lru.Find(id);
                if (node != null) _lru.Remove(node);
            }
        }

        /// <summary>
        /// Empties all three caches but keeps _activeLessonId, so the next OnLessonChanged with the
        /// same lesson does nothing.
        /// </summary>
        public void FlushConversationCache()
        {
            _prevResponseIdByStoryboard.Clear();
            _referenceSessions.Clear();
            _lru.Clear();
        }

        public void FlushConversationCacheForLesson(string lessonId)
        {
            // A blank lesson id does nothing. Any other id empties the whole cache, because
            // entries are keyed by storyboard only and not by lesson.
            if (string.IsNullOrWhiteSpace(lessonId)) return;
            FlushConversationCache();
            // The active lesson is cleared only when it is the lesson being flushed, compared
            // case-insensitively.
            if (string.Equals(_activeLessonId, lessonId, StringComparison.OrdinalIgnoreCase))
                _activeLessonId = string.Empty;
        }

        public void OnLessonChanged(string newLessonId)
        {
            // Compared case-insensitively, so changing only the case keeps the cache. A null id is
            // stored as empty, and moving from empty to null does not flush.
            if (!string.Equals(_activeLessonId, newLessonId, StringComparison.OrdinalIgnoreCase))
            {
                _activeLessonId = newLessonId ?? string.Empty;
                FlushConversationCache();
            }
        }

        /// <summary>
        /// Uses the default model and low reasoning effort, and forwards the lesson and storyboard
        /// ids unchanged.
        /// </summary>
        public async Task<string> SendMessageAsync(
            StoryboardContext context,
            IEnumerable<UploadedAssistantFile> refFiles,
            string lessonId,
            string storyboardId,
            CancellationToken token)
        {
            return await SendMessageCoreAsync(context, refFiles, lessonId, storyboardId, model: null, reasoningLevel: ResponseReasoningEffortLevel.Low, token: token);
        }

        public async Task<string> SendMessageAsync(
            StoryboardContext context,
            IEnumerable<UploadedAssistantFile> refFiles,
            string lessonId,
            string storyboardId,
            string model,
            ResponseReasoningEffortLevel reasoningLevel,
            CancellationToken token)
        {
            return await SendMessageCoreAsync(context, refFiles, lessonId, storyboardId, model, reasoningLevel, token);
        }

        /// <summary>
        /// The lesson is the active one and the storyboard id comes from the context. A null
        /// context gives a null id here, and SendMessageCoreAsync then throws ArgumentNullException
        /// for the context.
        /// </summary>
        public Task<string> SendMessageAsync(
            StoryboardContext context,
            IEnumerable<UploadedAssistantFile> refFiles,
            string model,
            ResponseReasoningEffortLevel reasoningLevel,
            CancellationToken token)
        {
            return SendMessageAsync(context, refFiles, _activeLessonId, context?.StoryboardId, model, reasoningLevel, token);
        }


        private async Task<string> SendMessageCoreAsync(
    StoryboardContext context,
    IEnumerable<UploadedAssistantFile> refFiles,
    string lessonId,
    string storyboardId,
    string model,
    ResponseReasoningEffortLevel reasoningLevel,
    CancellationToken token)
        {
            // Both checks run before any state changes, so a bad call leaves the warning, the
            // lesson and the cache as they were.
            if (context == null) throw new ArgumentNullException(nameof(context));

            if (string.IsNullOrWhiteSpace(storyboardId))
                throw new ArgumentException("storyboardId cannot be null/empty.", nameof(storyboardId));

            _lastWarningText = string.Empty;

            // A null lessonId keeps the previous active lesson. Unlike OnLessonChanged, a new id
            // here is recorded without emptying the conversation cache.
            _activeLessonId = lessonId ?? _activeLessonId;
            // Must run before the instructions and tool list are built, because both depend on
            // whether a reference session exists. The result also feeds LastReferences and the
            // fallback branch of ExecuteFunctionAsync.
            _currentReferences = await GetReferenceSessionAsync(_activeLessonId, storyboardId, context.UserInput, token);

            // From here until the method returns, the tool handlers and validators read this
            // summary and the XML beside it, so both must be set before any model call.
            _storyboardLayoutSummary = LayoutSummarizer.SummarizeStoryboardLayoutXml(context.StoryboardLayoutXml);
            _storyboardLayoutXml = context.StoryboardLayoutXml;
            _sbType = _storyboardLayoutSummary?.sbType ?? string.Empty;

            // Materialized once because the attachments are enumerated three times, for the note,
            // the pictures and the documents.
            var files = (refFiles ?? Enumerable.Empty<UploadedAssistantFile>()).ToList();

            var quickNote = QuickAttachments.Note(files);

            // This lookup also moves the storyboard to the front of the LRU list, or adds it
            // there, even when no response id is stored yet.
            var previousId = GetPreviousResponseId(storyboardId);
            bool isFirstTurn = string.IsNullOrWhiteSpace(previousId);

            var firstBlockBuilder = new StringBuilder();
            // On a first turn both layouts are inlined so the model need not call their tools.
            // Later turns rely on PreviousResponseId to carry them, so removing this branch would
            // cost extra tool round-trips.
            if (isFirstTurn)
            {
                firstBlockBuilder.AppendLine(
                    "REFERENCES FOR THIS STORYBOARD TYPE (already provided; do not call the tools that return them):");
                firstBlockBuilder.AppendLine(ExampleStoryboardFactory.FormatNote);
                firstBlockBuilder.AppendLine("--- start get_storyboard_layout_info ---");
                firstBlockBuilder.AppendLine(GetStoryboardLayoutInfoJson());
                firstBlockBuilder.AppendLine("--- end get_storyboard_layout_info ---");

                firstBlockBuilder.AppendLine("--- start get_common_layout_info ---");
                firstBlockBuilder.AppendLine(GetCommonLayoutInfoJson());
                firstBlockBuilder.AppendLine("--- end get_common_layout_info ---");
            }
            else
            {
                firstBlockBuilder.AppendLine(
                    "The storyboard layout and common layout provided earlier in this conversation still apply.");
            }

            firstBlockBuilder.AppendLine();
            // Echoes the raw lessonId argument, not the resolved active lesson, so a null argument
            // shows as an empty lessonId.
            firstBlockBuilder.AppendLine(
                "Scope: lessonId=" + (lessonId ?? string.Empty) + ", storyboardId=" + (storyboardId ?? string.Empty));

            firstBlockBuilder.AppendLine();

            firstBlockBuilder.AppendLine("The user wants to generate or update a storyboard of type '" + _sbType + "'.");

            if (!string.IsNullOrWhiteSpace(quickNote))
            {
                firstBlockBuilder.AppendLine().AppendLine(quickNote);
            }

            // Guidance appears only when a reference session exists, which matches the tool list
            // getting the reference tools and the itinerary line about search_references.
            if (_currentReferences != null)
            {
                firstBlockBuilder.AppendLine().AppendLine(_currentReferences.Guidance(storyboardId));
            }

            firstBlockBuilder.AppendLine();
            firstBlockBuilder.AppendLine("Use the provided base storyboard JSON as a starting point:");
            firstBlockBuilder.AppendLine("--- start base storyboard ---");
            firstBlockBuilder.AppendLine(context.CurrentStoryboardJson ?? string.Empty);
            firstBlockBuilder.AppendLine("--- end base storyboard ---");
            firstBlockBuilder.AppendLine();
            firstBlockBuilder.AppendLine(
                @"Here are the user’s instructions (DO NOT copy this text literally into the JSON — apply it to the base):");
            firstBlockBuilder.AppendLine(@"You must return only one storyboard JSON object.");
            // The user input is wrapped in single quotes without escaping, so quotes inside it
            // reach the model unchanged.
            firstBlockBuilder.AppendLine("'" + (context.UserInput ?? string.Empty) + "'");

            var userContent = new List<ResponseContentPart>
            {
                ResponseContentPart.CreateInputTextPart(firstBlockBuilder.ToString())
            };

            // QuickAttachments stay in the same user turn — pictures & text inline
            userContent.AddRange(QuickAttachments.PictureParts(files));
            // All parts go into one user message, so the text block, the pictures and the
            // documents arrive as a single turn.
            userContent.AddRange(QuickAttachments.DocumentParts(files));

            var turn = new List<ResponseItem> { ResponseItem.CreateUserMessageItem(userContent) };

            // The three flags pick optional instruction sections. The category comparison
            // lower-cases the layout category, so "Question" and "question" both count.
            var instructions = BuildInstructionsForThisRequest(
                usesCanvas: CanvasActionsJsonSummarizer.UsesCanvas(_storyboardLayoutSummary),
                isQuestion: _storyboardLayoutSummary.category.ToLower() == "question",
                includeReferences: _currentReferences != null);

            // A blank model uses the default. Other names are trimmed here and again in
            // GetResponsesClientCached, so " x " and "x" reach the same client.
            string chosenModel = string.IsNullOrWhiteSpace(model) ? _defaultModelOrDeployment : model.Trim();
            var client = GetResponsesClientCached(chosenModel);

            // Declared with using, so the diagnostics run is disposed on every exit, including the
            // no-op return and the final exception. The braces below only form a scope.
            using var diagnostics = AiDiagnosticsLog.BeginRun(
                "Storyboards", context.UserInput, chosenModel, reasoningLevel.ToString(), _sbType);
            {
                var options = new ResponseCreationOptions
                {
                    Instructions = instructions,
                    PreviousResponseId = previousId,
                };
                // A copy, so adding reference tools never changes _baseTools, which every request
                // shares.
                var requestTools = new List<ResponseTool>(_baseTools);

                if (_currentReferences != null)
                {
                    requestTools.AddRange(_currentReferences.Tools);
                }

                foreach (var t in requestTools) options.Tools.Add(t);

                // Reasoning options are attached according to the model. If the service rejects
                // them, the request is sent once more without them, and any other exception
                // propagates.
                ReasoningHandler.MaybeAttachReasoning(chosenModel, options, reasoningLevel);

                OpenAIResponse response;
                try
                {
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, turn, options, token, "SendMessageCoreAsync").ConfigureAwait(false);
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    options.ReasoningOptions = null;
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, turn, options, token, "SendMessageCoreAsync").ConfigureAwait(false);
                }

                // Run tools until model stops calling them
                response = await RunToolLoopAsync(client, response, requestTools, chosenModel, reasoningLevel, instructions, token, 25).ConfigureAwait(false);

                // Extract assistant text
                var assistantText = ExtractAssistantText(response) ?? string.Empty;
                // Cuts the reply down to the outermost braces. Text with no brace, such as "[]",
                // comes back only with fences removed, which lets the next check see it.
                assistantText = ExtractStoryboardJsonBlock(assistantText);

                // The prompt asks for "no storyboard was produced" to be expressed as an empty JSON
                // array, and outputs that are not JSON objects are not usable storyboards.  In such a
                // case, return the unchanged storyboard so the user does not also receive a confusing
                // schema-repair error after an intentional no-op.
                var noChangeCandidate = (assistantText ?? "").TrimStart();
                // For example, a reply of "[]" or "\"nothing to change\"" returns the current
                // storyboard. No response id is stored, so the conversation stays at the id from
                // an earlier turn.
                if (noChangeCandidate.StartsWith("[") || noChangeCandidate.StartsWith("\""))
                {
                    diagnostics.SetOutcome("no storyboard returned; kept the current storyboard");
                    return context.CurrentStoryboardJson ?? string.Empty;
                }

                if (!string.IsNullOrEmpty(assistantText))
                {
                    // Removes bracketed citation markers that follow the pattern shown, before the
                    // escaped-pattern pass below.
                    assistantText = System.Text.RegularExpressions.Regex.Replace(
                        assistantText,
                        @"【\d+(?::\d+)?†[^】]+】",
                        string.Empty);
                }

                // Strip OpenAI File Search citation markers (e.g. 【4:0†filename.ext】) before
                // JSON validation. They are artifacts of the Responses API and are not part of
                // the storyboard content.
                assistantText = StripOpenAICitations(assistantText);

                // Trimmed after the citations are removed, so a marker standing alone at either
                // end leaves no whitespace behind.
                assistantText = (assistantText ?? string.Empty).Trim();

                string normalizedJson;
                string valErrors;
                List<PropertyDefinition> missingRequiredCommonProperties;
                // Success path. Validation returns the persistence round-tripped JSON, and that
                // normalized text is what gets returned, not the raw reply.
                if (TryValidateStoryboardJson(assistantText, out normalizedJson, out valErrors, out missingRequiredCommonProperties))
                {
                    var bestJson = normalizedJson;
                    var responseIdToStore = response?.Id;
                    // Required common properties do not fail validation. They trigger up to two
                    // follow-up turns chained from this response, and the best valid result
                    // replaces bestJson.
                    if (missingRequiredCommonProperties.Count > 0)
                    {
                        var repairedMissing = await RepairMissingRequiredCommonPropertiesAsync(
                            client,
                            chosenModel,
                            reasoningLevel,
                            response?.Id,
                            normalizedJson,
                            missingRequiredCommonProperties,
                            token).ConfigureAwait(false);
                        if (!string.IsNullOrWhiteSpace(repairedMissing.Json))
                        {
                            bestJson = repairedMissing.Json;
                        }
                        if (!string.IsNullOrWhiteSpace(repairedMissing.ResponseId))
                        {
                            responseIdToStore = repairedMissing.ResponseId;
                        }
                        // Only properties still missing after the follow-up turns carry forward
                        // into the warning and the outcome text.
                        missingRequiredCommonProperties = repairedMissing.MissingProperties ?? missingRequiredCommonProperties;
                    }

                    if (missingRequiredCommonProperties.Count > 0)
                    {
                        _lastWarningText = BuildMissingRequiredCommonPropertiesWarning(missingRequiredCommonProperties);
                    }

                    // Stores the newest response in the chain, a follow-up's id when one ran, so
                    // the next user turn continues after the repair and not before it.
                    StorePreviousResponseId(storyboardId, responseIdToStore);
                    diagnostics.SetOutcome(missingRequiredCommonProperties.Count > 0
                        ? "ok, required common properties still missing"
                        : "ok");
                    return bestJson;
                }

                // Validation failed, so exactly one schema-repair turn is tried. It is chained to
                // the failed response so the model sees its own output.
                System.Console.WriteLine("Storyboard validation failed before repair: " + valErrors);
                diagnostics.Event("validation_failed", new Dictionary<string, object> { ["errors"] = AiDiagnosticsLog.Truncate(valErrors) });

                // Passes the cleaned candidate and the collected errors. An empty candidate
                // returns an empty result without a model call, and that leads to the exception
                // below.
                var repaired = await RepairToSchemaAsync(
                    client: client,
                    chosenModel: chosenModel,
                    reasoningLevel: reasoningLevel,
                    previousResponseId: response?.Id,
                    candidateJson: assistantText,
                    baseStoryboardJson: context.CurrentStoryboardJson,
                    validationErrors: valErrors,
                    token: token).ConfigureAwait(false);

                var repairedJson = repaired.Json;
                var repairedResponseId = repaired.ResponseId;

                // Final validation of repaired output
                repairedJson = (repairedJson ?? string.Empty).Trim();

                // repairErrors starts with a message so the exception still reads sensibly when
                // the repair gave no JSON and validation never ran to overwrite it.
                string repairedNormalizedJson;
                string repairErrors = "Repair returned no storyboard JSON.";
                if (!string.IsNullOrWhiteSpace(repairedJson) &&
                    TryValidateStoryboardJson(repairedJson, out repairedNormalizedJson, out repairErrors, out List<PropertyDefinition> repairedMissingProperties))
                {
                    // The repair's response id becomes the next starting point for this
                    // storyboard's conversation.
                    StorePreviousResponseId(storyboardId, repairedResponseId);
                    diagnostics.SetOutcome("ok after repair");
                    return repairedNormalizedJson;
                }

                System.Console.WriteLine("Storyboard repair failed validation: " + repairErrors);
                diagnostics.SetOutcome("failed: repair did not validate");
                diagnostics.Event("repair_failed", new Dictionary<string, object> { ["errors"] = AiDiagnosticsLog.Truncate(repairErrors) });
                // No response id is stored on this path, so the next send continues from whatever
                // id was stored before, or starts a first turn.
                throw new InvalidOperationException(
                    "The generated storyboard was invalid and its automatic repair also failed. " +
                    "Initial validation: " + valErrors + " Repair validation: " + repairErrors);
            }
        }

        private async Task<(string Json, string ResponseId)> RepairToSchemaAsync(
            OpenAIResponseClient client,
            string chosenModel,
            ResponseReasoningEffortLevel reasoningLevel,
            string previousResponseId,
            string candidateJson,
            string baseStoryboardJson,
            string validationErrors,
            CancellationToken token)
        {
            // Builds a one-shot repair prompt: fixed shape rules, the validation errors, an
            // example from the current layout, the invalid candidate and the base storyboard. It
            // returns the cleaned reply text and the response id.
            System.Console.WriteLine("Attempting storyboard repair...");
            if (client == null) throw new ArgumentNullException(nameof(client));

            candidateJson = candidateJson ?? string.Empty;
            baseStoryboardJson = baseStoryboardJson ?? string.Empty;
            validationErrors = validationErrors ?? string.Empty;

            // Nothing to repair, so no request is sent. The null id tells the caller there is no
            // response to chain from.
            if (string.IsNullOrWhiteSpace(candidateJson))
            {
                return (string.Empty, null);
            }

            var repairInstructions = new StringBuilder();

            repairInstructions.AppendLine("You are repairing a Storyboard JSON object so it passes host validation.");
            repairInstructions.AppendLine("Return ONLY one storyboard JSON object. JSON only. No markdown. No commentary.");
            repairInstructions.AppendLine();
            repairInstructions.AppendLine("Hard rules:");
            repairInstructions.AppendLine("- Output must satisfy the JSON Schema (enforced by structured output).");
            repairInstructions.AppendLine("- Output must parse in the host persistence framework (Storyboard.FromJson).");
            repairInstructions.AppendLine("- Do NOT remove content unless required to satisfy schema/parser.");
            repairInstructions.AppendLine("- Preserve sbid exactly as provided in the candidate/base.");
            repairInstructions.AppendLine("- Ensure title is a non-empty string.");
            repairInstructions.AppendLine("- properties must be an object with: { \"name\": \"properties\", \"props\": { ... } }");
            repairInstructions.AppendLine("- children must be an object with: { \"name\": \"children\", \"children\": [ ... ] }");
            repairInstructions.AppendLine("- Scalar props use: \"<propName>\": { \"type\": \"<string>\", \"value\": <any> }.");
            repairInstructions.AppendLine("- Rect props use the persistence shape: \"<propName>\": { \"type\": \"rect\", \"value\": { \"left\": <integer>, \"top\": <integer>, \"width\": <integer>, \"height\": <integer> } }.");
            repairInstructions.AppendLine();

            if (!string.IsNullOrWhiteSpace(validationErrors))
            {
                repairInstructions.AppendLine("Fix these validation errors (schema and/or parser):");
                repairInstructions.AppendLine("--- start errors ---");
                repairInstructions.AppendLine(validationErrors.Trim());
                repairInstructions.AppendLine("--- end errors ---");
                repairInstructions.AppendLine();
            }

            repairInstructions.AppendLine("An example of a valid storyboard of this type (placeholder values; follow its structure, not its content):");
            repairInstructions.AppendLine("--- start example ---");
            // Built from the layout summary set by SendMessageCoreAsync, so repair must run inside
            // that request after the summary is assigned.
            var example = GetExampleStoryboardJson();
            repairInstructions.AppendLine(example);
            repairInstructions.AppendLine("--- end example ---");
            repairInstructions.AppendLine();
            AiDiagnosticsLog.Current?.Event("example_sent", new Dictionary<string, object> { ["sbType"] = _sbType });
            repairInstructions.AppendLine("Here is the INVALID candidate JSON to repair:");
            repairInstructions.AppendLine("--- start candidate ---");
            repairInstructions.AppendLine(candidateJson);
            repairInstructions.AppendLine("--- end candidate ---");
            repairInstructions.AppendLine();

            if (!string.IsNullOrWhiteSpace(baseStoryboardJson))
            {
                repairInstructions.AppendLine("Reference base storyboard (for identity/shape; do not copy blindly):");
                repairInstructions.AppendLine("--- start base ---");
                repairInstructions.AppendLine(baseStoryboardJson);
                repairInstructions.AppendLine("--- end base ---");
                repairInstructions.AppendLine();
            }

            var input = new List<ResponseItem>
            {
                ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
                {
                    ResponseContentPart.CreateInputTextPart(repairInstructions.ToString())
                })
            };

            // No tools and no instructions are attached, so the repair turn cannot call functions
            // and relies only on this prompt and the conversation chain.
            var opts = new ResponseCreationOptions
            {
                PreviousResponseId = string.IsNullOrWhiteSpace(previousResponseId) ? null : previousResponseId
            };

            string formatDebug;
            // The result is ignored. If attaching the format fails, the request goes out without
            // structured output and only the prompt text constrains the reply.
            TryAttachStrictStoryboardStructuredOutput(opts, out formatDebug);
            ReasoningHandler.MaybeAttachReasoning(chosenModel, opts, reasoningLevel);

            OpenAIResponse resp;
            try
            {
                resp = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, "RepairToSchemaAsync").ConfigureAwait(false);
            }
            catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
            {
                opts.ReasoningOptions = null;
                resp = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, "RepairToSchemaAsync").ConfigureAwait(false);
            }

            // Cleaned the same way as the main reply, but StripOpenAICitations is not applied here
            // and the text is not validated. The caller validates it.
            var assistantText = ExtractAssistantText(resp) ?? string.Empty;
            assistantText = ExtractStoryboardJsonBlock(assistantText);

            if (!string.IsNullOrEmpty(assistantText))
            {
                assistantText = System.Text.RegularExpressions.Regex.Replace(
                    assistantText,
                    @"【\d+(?::\d+)?†[^】]+】",
                    string.Empty);
            }

            return ((assistantText ?? string.Empty).Trim(), resp?.Id);
        }

        private async Task<(string Json, string ResponseId, List<PropertyDefinition> MissingProperties)> RepairMissingRequiredCommonPropertiesAsync(
            OpenAIResponseClient client,
            string chosenModel,
            ResponseReasoningEffortLevel reasoningLevel,
            string previousResponseId,
            string candidateJson,
            List<PropertyDefinition> missingRequiredCommonProperties,
            CancellationToken token)
        {
            // Asks the model to add required common properties that are still missing, for at most
            // two attempts. Each attempt resends the best valid JSON so far with the current
            // missing list and is chained to the newest response.
            if (client == null) throw new ArgumentNullException(nameof(client));

            var lastKnownMissing = (missingRequiredCommonProperties ?? new List<PropertyDefinition>())
                .Where(property => property != null)
                .ToList();
            // With no candidate or nothing missing, no request is sent and the inputs return as
            // they are, trimmed, with nulls dropped from the list.
            if (string.IsNullOrWhiteSpace(candidateJson) || lastKnownMissing.Count == 0)
            {
                return ((candidateJson ?? string.Empty).Trim(), previousResponseId, lastKnownMissing);
            }

            string currentResponseId = previousResponseId;
            string bestJson = (candidateJson ?? string.Empty).Trim();
            int attempt = 1;
            // For example, with two properties missing, if the first attempt adds one, bestJson
            // takes that output and the second attempt lists only the other. The loop stops early
            // once the list is empty.
            while (attempt <= 2)
            {
                var repairInstructions = new StringBuilder();
                repairInstructions.AppendLine("You returned a storyboard JSON object that is structurally valid, but it is still missing required common/global properties.");
                repairInstructions.AppendLine("Update the candidate storyboard JSON to add those required properties while preserving the existing storyboard identity and authored content.");
                repairInstructions.AppendLine("Return ONLY one storyboard JSON object. JSON only. No markdown. No commentary.");
                repairInstructions.AppendLine();
                repairInstructions.AppendLine("Use the common layout information already returned earlier in this response chain.");
                repairInstructions.AppendLine("If you are unsure about a required property, choose the safest reasonable value instead of omitting it.");
                repairInstructions.AppendLine();
                repairInstructions.AppendLine("Required properties still missing:");
                foreach (var property in lastKnownMissing)
                {
                    repairInstructions.AppendLine("- " + BuildPropertyInstructionLine(property));
                }
                repairInstructions.AppendLine();
                repairInstructions.AppendLine("Candidate storyboard JSON:");
                repairInstructions.AppendLine("--- start candidate ---");
                repairInstructions.AppendLine(bestJson);
                repairInstructions.AppendLine("--- end candidate ---");

                var input = new List<ResponseItem>
                {
                    ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
                    {
                        ResponseContentPart.CreateInputTextPart(repairInstructions.ToString())
                    })
                };

                var opts = new ResponseCreationOptions
                {
                    PreviousResponseId = string.IsNullOrWhiteSpace(currentResponseId) ? null : currentResponseId,
                    Instructions = null
                };
                // Only the house-style block is sent as instructions, not the full system prompt.
                // A null or empty block leaves Instructions null.
                var repairInstructionBlock = HouseStyle.Section();
                opts.Instructions = string.IsNullOrEmpty(repairInstructionBlock) ? null : repairInstructionBlock.Trim();

                string formatDebug;
                TryAttachStrictStoryboardStructuredOutput(opts, out formatDebug);
                ReasoningHandler.MaybeAttachReasoning(chosenModel, opts, reasoningLevel);

                OpenAIResponse resp;
                try
                {
                    resp = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, "RepairMissingRequiredCommonPropertiesAsync").ConfigureAwait(false);
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    opts.ReasoningOptions = null;
                    resp = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, input, opts, token, "RepairMissingRequiredCommonPropertiesAsync").ConfigureAwait(false);
                }

                // The newest id is kept even when its text then fails validation, so the next
                // attempt and the id stored by the caller follow the latest response.
                currentResponseId = resp?.Id ?? currentResponseId;
                var assistantText = ExtractAssistantText(resp) ?? string.Empty;
                assistantText = ExtractStoryboardJsonBlock(assistantText);

                if (!string.IsNullOrEmpty(assistantText))
                {
                    assistantText = System.Text.RegularExpressions.Regex.Replace(
                        assistantText,
                        "ã€\u0090\\d+(?::\\d+)?â€\u00A0[^ã€‘]+ã€‘",
                        string.Empty);
                }

                assistantText = StripOpenAICitations(assistantText);
                assistantText = (assistantText ?? string.Empty).Trim();

                string normalizedJson;
                string validationErrors;
                List<PropertyDefinition> stillMissingProperties;
                // Only valid output replaces bestJson and the missing list. An invalid attempt
                // still uses up one of the two tries and keeps the previous best.
                if (!string.IsNullOrWhiteSpace(assistantText) &&
                    TryValidateStoryboardJson(assistantText, out normalizedJson, out validationErrors, out stillMissingProperties))
                {
                    bestJson = normalizedJson;
                    lastKnownMissing = stillMissingProperties ?? new List<PropertyDefinition>();
                    if (lastKnownMissing.Count == 0)
                    {
                        break;
                    }
                }

                attempt++;
            }

            return (bestJson, currentResponseId, lastKnownMissing);
        }

        private async Task<ReferenceToolSession> GetReferenceSessionAsync(string lessonId, string storyboardId, string request, CancellationToken token)
        {
            ReferenceToolSession session;
            try
            {
                // A session is started on every send. Cancellation propagates, while any other
                // failure is logged and treated as having no references.
                session = await ReferenceToolSession.StartAsync(lessonId, token).ConfigureAwait(false);
            }
            catch (OperationCanceledException)
            {
                throw;
            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.TraceWarning("[References] " + ex.Message);
                session = null;
            }

            // Without a session, any cached one for this storyboard is dropped, so LastReferences
            // becomes null and no reference tools are offered.
            if (session == null)
            {
                _referenceSessions.Remove(storyboardId);
                return null;
            }

            // When the new session covers the same documents, the cached session is kept along
            // with its earlier Report, including the Request recorded when it was first stored.
            if (_referenceSessions.TryGetValue(storyboardId, out var existing) &&
                existing.DocumentKey == session.DocumentKey)
            {
                return existing;
            }

            // A new or changed session records the current request and replaces the cached entry.
            session.Report.Request = request;
            _referenceSessions[storyboardId] = session;
            return session;
        }

        private async Task<OpenAIResponse> RunToolLoopAsync(
            OpenAIResponseClient client,
            OpenAIResponse response,
            IEnumerable<ResponseTool> requestTools,
            string chosenModel,
            ResponseReasoningEffortLevel reasoningLevel,
            string instructions,
            CancellationToken token,
            int maxToolRounds = 25)
        {
            // Runs rounds of function calls. Each round executes every call in the latest
            // response, sends the outputs chained to that response, and takes the reply as the new
            // latest response. It returns when a reply has no calls or the cap is reached, and in
            // that last case the returned response may still hold calls.
            if (client == null) throw new ArgumentNullException(nameof(client));
            if (response == null) throw new ArgumentNullException(nameof(response));
            if (maxToolRounds < 1) maxToolRounds = 1;

            int rounds = 0;
            // rounds++ is compared before the calls are read. With the default of 25, at most 25
            // follow-ups are sent, and a value below 1 was raised to 1 above.
            while (rounds++ < maxToolRounds && TryGetFunctionCalls(response, out var calls))
            {
                token.ThrowIfCancellationRequested();

                var outputs = new List<ResponseItem>(calls.Count);
                var seenIds = new HashSet<string>(StringComparer.Ordinal);

                foreach (var call in calls)
                {
                    string callId = GetFunctionCallId(call);
                    // Calls without an id are skipped, because an output can only be paired with
                    // its call by that id.
                    if (string.IsNullOrEmpty(callId)) continue;

                    // Avoid duplicates within the same loop iteration only.
                    if (!seenIds.Add(callId)) continue;

                    // Calls run one after another, in the order the model returned them. Tool
                    // failures come back as error strings, not exceptions, so one bad call does
                    // not end the round.
                    var resultJson = await ExecuteFunctionAsync(call, token).ConfigureAwait(false);
                    outputs.Add(ResponseItem.CreateFunctionCallOutputItem(callId, resultJson ?? string.Empty));
                }

                // Reached only when every call lacked an id or repeated an id already seen, so
                // there is nothing to answer.
                if (outputs.Count == 0)
                {
                    throw new InvalidOperationException("Found tool calls but built 0 outputs.");
                }
                // Background images made by this round's get_canvas_background calls are sent as a
                // user message after the function outputs, each labeled with its file name.
                if (_pendingCanvasImages.Count > 0)
                {
                    var imageParts = new List<ResponseContentPart>();
                    foreach (var image in _pendingCanvasImages)
                    {
                        imageParts.Add(ResponseContentPart.CreateInputTextPart("Canvas stage with background: " + image.FileName));
                        imageParts.Add(ResponseContentPart.CreateInputImagePart(BinaryData.FromBytes(image.StagePng, "image/png"), ResponseImageDetailLevel.High));
                    }
                    AiDiagnosticsLog.Current?.Event("images_attached", new Dictionary<string, object> { ["images"] = _pendingCanvasImages.Select(image => image.FileName).ToList() });
                    _pendingCanvasImages.Clear();
                    outputs.Add(ResponseItem.CreateUserMessageItem(imageParts));
                }

                // Every follow-up resends the same instructions and the same tool list. Leaving
                // out the tools would stop the model from calling functions in later rounds.
                var followup = new ResponseCreationOptions
                {
                    PreviousResponseId = response.Id,
                    Instructions = instructions
                };
                ReasoningHandler.MaybeAttachReasoning(chosenModel, followup, reasoningLevel);

                foreach (var tool in requestTools)
                    followup.Tools.Add(tool);

                try
                {
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, outputs, followup, token, "RunToolLoopAsync");
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    followup.ReasoningOptions = null;
                    response = await AiDiagnosticsLog.CreateResponseLoggedAsync(client, outputs, followup, token, "RunToolLoopAsync");
                }
            }

            return response;
        }


        // -----------------------
        // Tool output methods
        // -----------------------

        private string GetStoryboardLayoutInfoJson()
        {
            // Serialized with default System.Text.Json options, so property names stay as declared
            // on the summary type. The same text is inlined on a first turn and returned by the
            // tool.
            if (_storyboardLayoutSummary != null)
            {
                return System.Text.Json.JsonSerializer.Serialize(_storyboardLayoutSummary, new JsonSerializerOptions());
            }

            return "{\"error\":\"Storyboard layout not set.\"}";
        }

        private string GetCommonLayoutInfoJson()
        {
            // Returns an error object instead of throwing when InitializeAsync has not set the
            // common layout, so the model gets a readable reply.
            if (_commonLayoutSummary != null)
            {
                return System.Text.Json.JsonSerializer.Serialize(_commonLayoutSummary, new JsonSerializerOptions());
            }

            return "{\"error\":\"Common layout not set.\"}";
        }

        private string GetExampleStoryboardJson()
        {
            var layout = _storyboardLayoutSummary;
            var common = _commonLayoutSummary;
            // Uses the current storyboard's sbid so the example carries the real identity. With no
            // storyboard in StateData, each call makes a new GUID, so two calls give different
            // ids.
            var storyboard = StateData.Storyboard?.SBID ?? Guid.NewGuid().ToString();
            return ExampleStoryboardFactory.CreateExampleStoryboardJson(
                layout,
                common,
                storyboard,
                "Example " + (_storyboardLayoutSummary?.sbType ?? "Storyboard"));
        }


        private async Task<string> ExecuteFunctionAsync(FunctionCallResponseItem call, CancellationToken token)
        {
            var sw = System.Diagnostics.Stopwatch.StartNew();
            try
            {
                // Arguments are read by reflection and parsed into a case-insensitive map of
                // strings. Malformed JSON gives an empty map, so handlers see missing keys as
                // null.
                var argsJson = GetArgsJson(call) ?? string.Empty;
                var args = SafeParseArgs(argsJson);
                Console.WriteLine($"Executing tool: {call.FunctionName} with args: {argsJson}");

                string result;
                // The case names must match the function names declared in BuildTools. A name that
                // matches no case goes to the reference session when that session handles it.
                switch (call.FunctionName)
                {
                    case "get_simulation_authoring_guidelines":
                        result = SimulationAuthoringReference.Read();
                        break;
                    case "get_storyboard_layout_info":
                        result = GetStoryboardLayoutInfoJson();
                        break;

                    case "get_common_layout_info":
                        result = GetCommonLayoutInfoJson();
                        break;

                    case "get_canvas_layout_info":
                        // Reads the canvas action definitions from project properties. When there
                        // are none, an error object is returned and no summary is produced.
                        var actions = ProjectProperties.Canvas.GetPPC("Actions", new Impression.Persistence.PersistedPropertiesCollection("Actions"));
                        if (actions.Length == 0)
                        {
                            result = "{\"error\":\"No canvas actions found.\"}";
                            break;
                        }
                        result = CanvasActionsJsonSummarizer.SummarizeActionsToJson(actions.ToXmlString(true), true);
                        break;

                    case "get_question_specific_info":
                        result = System.Text.Json.JsonSerializer.Serialize(
                            QuestionSpecificInfoProvider.GetQuestionSpecificInfo(),
                            new System.Text.Json.JsonSerializerOptions());
                        break;

                    case "measure_canvas_text":
                        result = await CanvasTextMeasurementTool.ExecuteAsync(argsJson, token).ConfigureAwait(false);
                        break;

                    case "get_canvas_background":
                        // Each argument is optional: a missing key leaves its variable null. The
                        // result is added to the pending images only when a stage PNG came back.
                        args.TryGetValue("filename", out string backgroundFileName);
                        args.TryGetValue("description", out string backgroundDescription);
                        args.TryGetValue("basedOn", out string backgroundBasedOn);
                        var canvasBackground = await _canvasBackgroundTool.GetOrGenerateAsync(StateData.Storyboard, backgroundFileName, backgroundDescription, backgroundBasedOn, token).ConfigureAwait(false);
                        if (canvasBackground.StagePng != null) _pendingCanvasImages.Add(canvasBackground);
                        result = canvasBackground.Json;
                        break;

                    case "get_example_storyboard_json":
                        result = GetExampleStoryboardJson();
                        break;
                    case "get_current_lesson_storyboards_json":
                        result = GetCurrentLessonStoryboardsJson();
                        break;

                    case "get_storyboard_ancestor_context":
                        // Always walks at most 25 ancestors, starting from the storyboard in
                        // StateData.
                        result = BuildAncestorContextJson(25);
                        break;

                    case "get_storyboard_schema_json":
                        // Read from the application folder on every call. A missing file throws,
                        // and the catch below turns that into an error string for the model.
                        result = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI/Resources/Storyboard.schema.json"));
                        break;

                    case "get_audio_sequencer_timing":
                        {
                            args.TryGetValue("audioScript", out string audioScript);
                            // The media property name comes from the layout, and "AudioFile" is
                            // used when the layout gives none. The existing asset is passed on so
                            // the tool can reuse its audio or VTT.
                            var mediaPropertyName = _storyboardLayoutSummary?.children?.mediaFilePropertyName;
                            if (string.IsNullOrWhiteSpace(mediaPropertyName)) mediaPropertyName = "AudioFile";
                            var existingAudio = StateData.Storyboard?.Properties?.GetAsset(mediaPropertyName, null);
                            result = await _audioSequencerTool.GetOrGenerateAsync(audioScript, existingAudio, token).ConfigureAwait(false);
                        }
                        break;

                    case "get_video_sequencer_timing":
                        {
                            // Same lookup as the audio case, with "VideoFile" as the fallback
                            // name.
                            var mediaPropertyName = _storyboardLayoutSummary?.children?.mediaFilePropertyName;
                            if (string.IsNullOrWhiteSpace(mediaPropertyName)) mediaPropertyName = "VideoFile";
                            var existingVideo = StateData.Storyboard?.Properties?.GetAsset(mediaPropertyName, null);
                            result = await _videoSequencerTool.GetOrTranscribeAsync(existingVideo, token).ConfigureAwait(false);
                        }
                        break;

                    default:
                        if (_currentReferences != null && _currentReferences.Handles(call.FunctionName))
                            result = await _currentReferences.ExecuteAsync(call.FunctionName, argsJson, token).ConfigureAwait(false);
                        else result = "[Error] Unhandled tool: " + call.FunctionName;
                        break;
                }

                // Both outcomes are recorded with the elapsed time. On failure the same error text
                // is both logged and returned to the model.
                sw.Stop();
                AiDiagnosticsLog.Current?.RecordTool(call.FunctionName, argsJson, result, sw.ElapsedMilliseconds);
                return result;
            }
            catch (OperationCanceledException) { throw; }
            catch (Exception ex)
            {
                sw.Stop();
                AiDiagnosticsLog.Current?.RecordTool(call?.FunctionName, GetArgsJson(call), "[Error] Tool handler failed: " + ex.Message, sw.ElapsedMilliseconds);
                return "[Error] Tool handler failed: " + ex.Message;
            }
        }

        private bool TryAttachStrictStoryboardStructuredOutput(
    ResponseCreationOptions options,
    out string debug)
        {
            // Attaches a JSON-schema output format to the options by reflection, so it works with
            // more than one shape of the SDK's text-options API. It returns false with a reason in
            // debug when no known shape fits.
            debug = string.Empty;

            if (options == null)
            {
                debug = "options was null.";
                return false;
            }

            // SHALLOW schema: only enforce top-level shape + types.
            string schemaJson =
                "{\"type\":\"object\",\"additionalProperties\":false," +
                "\"required\":[\"sbid\",\"title\",\"identifier\",\"type\",\"shortid\",\"classification\",\"category\",\"properties\",\"children\"]," +
                "\"properties\":{" +
                "\"sbid\":{\"type\":\"string\"}," +
                "\"title\":{\"type\":\"string\"}," +
                "\"identifier\":{\"type\":\"string\"}," +
                "\"type\":{\"type\":\"string\"}," +
                "\"shortid\":{\"type\":\"integer\"}," +
                "\"classification\":{\"type\":\"string\"}," +
                "\"category\":{\"type\":\"string\",\"enum\":[\"unknown\",\"interaction\",\"layout\",\"menu\",\"question\",\"presentation\",\"simulation\",\"container\",\"other\"]}," +
                "\"properties\":{" +
                "\"type\":\"object\",\"additionalProperties\":false," +
                "\"required\":[\"name\",\"props\"]," +
                "\"properties\":{" +
                "\"name\":{\"type\":\"string\"}," +
                "\"props\":{" +
                "\"type\":\"object\"," +
                "\"additionalProperties\":{" +
                "\"type\":\"object\",\"additionalProperties\":true," +
                "\"required\":[\"type\",\"value\"]," +
                "\"properties\":{" +
                "\"type\":{\"type\":\"string\"}," +
                "\"value\":{}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}," +
                "\"children\":{" +
                "\"type\":\"object\",\"additionalProperties\":false," +
                "\"required\":[\"name\",\"children\"]," +
                "\"properties\":{" +
                "\"name\":{\"type\":\"string\"}," +
                "\"children\":{" +
                "\"type\":\"array\"," +
                "\"items\":{" +
                "\"type\":\"object\",\"additionalProperties\":false," +
                "\"required\":[\"id\",\"type\",\"name\",\"props\"]," +
                "\"properties\":{" +
                "\"id\":{\"type\":\"string\"}," +
                "\"type\":{\"type\":\"string\"}," +
                "\"name\":{\"type\":\"string\"}," +
                "\"props\":{" +
                "\"type\":\"object\"," +
                "\"additionalProperties\":{" +
                "\"type\":\"object\",\"additionalProperties\":true," +
                "\"required\":[\"type\",\"value\"]," +
                "\"properties\":{" +
                "\"type\":{\"type\":\"string\"}," +
                "\"value\":{}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}" +
                "}";

            try
            {
                // The handwritten schema is parsed first so an edit that breaks its JSON fails
                // here with a clear message. It checks only the top level, the properties and
                // children wrappers, and each prop's type and value, where an empty value schema
                // accepts anything.
                JObject.Parse(schemaJson);
            }
            catch (Exception ex)
            {
                debug = "Shallow schema JSON was invalid: " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }

            try
            {
                var optType = options.GetType();

                var textProp = optType.GetProperty("TextOptions") ?? optType.GetProperty("Text");
                if (textProp == null)
                {
                    debug = "No TextOptions/Text property found on ResponseCreationOptions.";
                    return false;
                }

                var textObj = textProp.GetValue(options);
                if (textObj == null)
                {
                    // When the options have no text object yet, one is made with its parameterless
                    // constructor and assigned before its format is set.
                    var ctor = textProp.PropertyType.GetConstructor(Type.EmptyTypes);
                    if (ctor == null)
                    {
                        debug = "'" + textProp.PropertyType.FullName + "' has no default ctor.";
                        return false;
                    }

                    textObj = ctor.Invoke(null);
                    textProp.SetValue(options, textObj);
                }

                var textObjType = textObj.GetType();

                var formatProp = textObjType.GetProperty("TextFormat") ?? textObjType.GetProperty("Format");
                if (formatProp == null)
                {
                    debug = "'" + textObjType.FullName + "' has no TextFormat/Format property.";
                    return false;
                }

                // Preferred: ResponseTextFormat.CreateJsonSchemaFormat(...)
                if (formatProp.PropertyType.FullName == "OpenAI.Responses.ResponseTextFormat")
                {
                    var createJson = formatProp.PropertyType
                        .GetMethods(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static)
                        .FirstOrDefault(m => m.Name == "CreateJsonSchemaFormat");

                    if (createJson != null)
                    {
                        var ps = createJson.GetParameters();
                        var args = new object[ps.Length];

                        // For example, a factory taking name, schema and strict receives
                        // "storyboard", the schema text or BinaryData as its type requires, and
                        // false.
                        for (int i = 0; i < ps.Length; i++)
                        {
                            var p = ps[i];
                            var n = p.Name ?? string.Empty;

                            if (n.Equals("name", StringComparison.OrdinalIgnoreCase) ||
                                n.Equals("jsonSchemaFormatName", StringComparison.OrdinalIgnoreCase) ||
                                n.Equals("formatName", StringComparison.OrdinalIgnoreCase))
                            {
                                args[i] = "storyboard";
                                continue;
                            }

                            if (n.Equals("schema", StringComparison.OrdinalIgnoreCase) ||
                                n.Equals("jsonSchema", StringComparison.OrdinalIgnoreCase))
                            {
                                // The schema may be expected as BinaryData or as a string.
                                if (p.ParameterType.FullName == "System.BinaryData" || p.ParameterType.Name == "BinaryData")
                                {
                                    args[i] = BinaryData.FromString(schemaJson);
                                    continue;
                                }

                                if (p.ParameterType == typeof(string))
                                {
                                    args[i] = schemaJson;
                                    continue;
                                }

                                debug = "CreateJsonSchemaFormat param '" + p.Name + "' has unsupported type '" + p.ParameterType.FullName + "'.";
                                return false;
                            }

                            if (n.Equals("description", StringComparison.OrdinalIgnoreCase))
                            {
                                args[i] = "Return ONLY one storyboard JSON object matching the schema.";
                                continue;
                            }

                            if (n.Equals("jsonSchemaIsStrict", StringComparison.OrdinalIgnoreCase) ||
                                n.Equals("strict", StringComparison.OrdinalIgnoreCase))
                            {
                                // The handcrafted schema is not written in strict-mode form.
                                args[i] = false;
                                continue;
                            }

                            // An unknown optional parameter keeps its declared default value.
                            if (p.HasDefaultValue)
                                args[i] = p.DefaultValue;
                            else
                            {
                                debug = "CreateJsonSchemaFormat has unhandled required param '" + p.Name + "' of type '" + p.ParameterType.FullName + "'.";
                                return false;
                            }
                        }

                        var newFormat = createJson.Invoke(null, args);
                        formatProp.SetValue(textObj, newFormat);

                        debug = "Attached SHALLOW structured output via " + optType.FullName + "." + textProp.Name + "." + formatProp.Name + " using ResponseTextFormat.CreateJsonSchemaFormat.";
                        return true;
                    }

                    debug = "ResponseTextFormat.CreateJsonSchemaFormat not found on this SDK version.";
                    return false;
                }

                // Fallback if format property is BinaryData/string
                if (formatProp.PropertyType.FullName == "System.BinaryData" || formatProp.PropertyType.Name == "BinaryData")
                {
                    var wrapper = new JObject
                    {
                        ["type"] = "json_schema",
                        ["json_schema"] = new JObject
                        {
                            ["name"] = "storyboard",
                            ["schema"] = JObject.Parse(schemaJson)
                        }
                    };

                    formatProp.SetValue(textObj, BinaryData.FromString(wrapper.ToString(Newtonsoft.Json.Formatting.None)));
                    debug = "Attached SHALLOW structured output via " + optType.FullName + "." + textProp.Name + "." + formatProp.Name + " (BinaryData).";
                    return true;
                }

                if (formatProp.PropertyType == typeof(string))
                {
                    var wrapper = new JObject
                    {
                        ["type"] = "json_schema",
                        ["json_schema"] = new JObject
                        {
                            ["name"] = "storyboard",
                            ["schema"] = JObject.Parse(schemaJson)
                        }
                    };

                    formatProp.SetValue(textObj, wrapper.ToString(Newtonsoft.Json.Formatting.None));
                    debug = "Attached SHALLOW structured output via " + optType.FullName + "." + textProp.Name + "." + formatProp.Name + " (string).";
                    return true;
                }

                debug = "Unsupported TextFormat/Format property type: '" + formatProp.PropertyType.FullName + "'.";
                return false;
            }
            catch (Exception ex)
            {
                debug = "Failed attaching structured output: " + ex.GetType().Name + ": " + ex.Message;
                return false;
            }
        }


        private string GetCurrentLessonStoryboardsJson()
        {
            try
            {
                // Returns only the storyboards array of the lesson JSON, compact. A missing array
                // or any exception returns "[]", the same as an empty lesson.
                var lesson = StateData.Lesson;
                if (lesson == null)
                    return "{\"error\":\"No current lesson.\"}";

                var json = LessonForAi.ToJson(lesson);
                if (string.IsNullOrWhiteSpace(json))
                    return "{\"error\":\"Lesson JSON was empty.\"}";

                var root = JObject.Parse(json);
                var storyboards = root["storyboards"] as JArray;

                return storyboards != null
                    ? storyboards.ToString(Newtonsoft.Json.Formatting.None)
                    : "[]";
            }
            catch
            {
                return "[]";
            }
        }

        private static string BuildAncestorContextJson(int maxAncestors = 25)
        {
            // Builds the chain of parents for the storyboard in StateData, root first. It returns
            // "{}" when there is no lesson, no storyboard, no map containing the storyboard, no
            // id, or no matching entry in the collection.
            if (StateData.Lesson == null || StateData.Storyboard == null)
                return "{}";

            var maps = StateData.Lesson.Maps;
            LessonMap currentMap = null;

            // Only the first map containing the storyboard is used, so a storyboard placed in
            // several maps gets the parents from that one map.
            foreach (LessonMap map in maps)
            {
                if (map.Contains(StateData.Storyboard))
                {
                    currentMap = map;
                    break;
                }
            }

            var collection = StateData.Lesson.Storyboards;
            string currentSbid = StateData.Storyboard.SBID;

            if (currentMap == null || collection == null || string.IsNullOrWhiteSpace(currentSbid))
                return "{}";

            Impression.Persistence.Storyboard current = null;
            // An indexer exception for an unknown id is treated as not found.
            try { current = collection[currentSbid]; }
            catch { current = null; }

            if (current == null)
                return "{}";

            // Root-to-parent list
            var ancestors = new System.Collections.Generic.List<Impression.Persistence.Storyboard>();
            Impression.Persistence.Storyboard menuParent = null;

            var cursor = current;
            int guard = 0;

            // Each step asks the map for the parent and stops at the top, at a parent whose id
            // equals the child's, or after the guard count. Math.Max keeps at least one step even
            // for a non-positive limit.
            while (cursor != null && guard++ < Math.Max(1, maxAncestors))
            {
                var parent = currentMap.ParentOf(cursor, collection);
                if (parent == null)
                    break;

                if (string.Equals(parent.SBID, cursor.SBID, StringComparison.OrdinalIgnoreCase))
                    break;

                ancestors.Add(parent);

                if (menuParent == null && parent.Category == Impression.Persistence.StoryboardCategories.menu)
                    menuParent = parent;

                cursor = parent;
            }

            // Parents were collected from the nearest upward. For example, a menu above a topic
            // above the current storyboard is collected as [topic, menu] and becomes [menu,
            // topic].
            ancestors.Reverse();

            var payload = new AncestorContextPayload
            {
                current = AncestorContextNode.FromStoryboard(current),
                ancestors = ancestors.ConvertAll(AncestorContextNode.FromStoryboard)
            };

            var opts = new JsonSerializerOptions { WriteIndented = false };
            return System.Text.Json.JsonSerializer.Serialize(payload, opts);
        }

        private string BuildInstructionsForThisRequest(bool usesCanvas = false, bool isQuestion = false, bool includeReferences = false)
        {
            // Put together in a fixed order: system prompt, house style, numbered itinerary, then
            // sections chosen by the layout and the flags, then fixed output rules. Step 4 has two
            // versions, and steps 6 to 8 appear only for questions and canvas layouts.
            var sb = new StringBuilder();
            if (!string.IsNullOrWhiteSpace(_systemPrompt))
                sb.AppendLine(_systemPrompt);

            sb.Append(HouseStyle.Section());
            sb.AppendLine("TOOL ITINERARY (you MUST follow in order):");
            sb.AppendLine("1) The storyboard layout info for the current storyboard type is provided in the request (or earlier in this conversation).");
            sb.AppendLine("2) The common layout info is provided the same way; integrate common properties where appropriate.");
            sb.AppendLine("3) Do not call get_storyboard_layout_info() or get_common_layout_info() unless that information is missing.");
            sb.AppendLine("   For common child collections, use the returned child propertyName/type as the actual ce.name/ce.type tokens. Do not substitute template labels or layout element class names.");
            sb.AppendLine("   In common CEC properties, ce.type is normally the collection propertyName, while ce.name identifies the specific child template.");
            sb.AppendLine("   For Warnings/Cautions/Notes specifically, do not use labels like Note1/Note2 or layout class names like WCNItem as ce.name/ce.type unless the common layout explicitly says to.");
            if (includeReferences)
            {
                sb.AppendLine("4) For facts, call search_references(query) to look them up in the lesson's reference documents (see REFERENCES in the request), and record the passages you relied on with record_sources before returning the storyboard. Never make up facts, values or procedures.");
            }
            else
            {
                sb.AppendLine("4) If you need facts, use general knowledge and do not invent citations.");
            }
            sb.AppendLine("5) If user requests information in other storyboards.  (This will often be the case for questions types), call get_current_lesson_storyboards_json() - but use this sparingly for non-question types.");

            // The sequencer section appears only for the three named collection types, compared
            // case-insensitively, and lists every child kind key from the layout.
            if (_storyboardLayoutSummary?.children is not null &&
    (string.Equals(_storyboardLayoutSummary.children.collectionType, "AudioSequencer", StringComparison.OrdinalIgnoreCase) ||
     string.Equals(_storyboardLayoutSummary.children.collectionType, "TimeSequencer", StringComparison.OrdinalIgnoreCase) ||
     string.Equals(_storyboardLayoutSummary.children.collectionType, "VideoSequencer", StringComparison.OrdinalIgnoreCase)))
            {
                var availableChildKinds = string.Join(", ", _storyboardLayoutSummary.children.items.Keys);
                sb.AppendLine("SEQUENCER COMPOSITION WORKFLOW (required for this presentation):");
                sb.AppendLine("- Inventory every exact child kind in children.items before composing. Available ce.name kinds: " + availableChildKinds + ".");
                sb.AppendLine("- Use the broadest meaningful variety of those kinds. Do not limit the presentation to adding/removing text and graphics when other action kinds are available.");
                sb.AppendLine("- Deliberately use applicable lifecycle and emphasis kinds—such as swap, replace, remove, burst, effect, or highlight—at meaningful beats. Reference actions must target compatible children that already exist at that point in the sequence.");
                sb.AppendLine("- Graphics are mandatory whenever children.items exposes a graphic-bearing kind. A normal multi-beat presentation must contain at least two distinct sequenced graphics; a genuinely single-beat presentation must still contain at least one. Give each new graphic a unique descriptive .png filename and a specific generation-ready description.");
                sb.AppendLine("- Distribute graphics across the timeline and use them to carry instructional meaning, not merely as decoration or a single token opening image.");
            }

            // Audio steps depend on the layout's audio flag alone. The graphic-child line is left
            // out for canvas layouts, which get their own graphic rules below.
            if (_storyboardLayoutSummary?.children?.hasAudioSequencer == true)
            {
                sb.AppendLine("AUDIO SEQUENCER WORKFLOW (required):");
                sb.AppendLine("- Write the complete narration script before creating sequencer actions.");
                sb.AppendLine("- Call get_audio_sequencer_timing(audioScript). If the current Audio Sequencer already has a readable VTT file, the tool returns the existing asset and VTT. If it has usable audio but no valid VTT, the tool preserves and transcribes that audio. Only when there is no usable audio does it generate the MP3/VTT pair from audioScript.");
                sb.AppendLine("- Put the returned audioAsset in storyboard.properties using the layout's children.mediaFilePropertyName.");
                sb.AppendLine("- Use the returned VTT cue times to set accurate action times. Position is an absolute time in milliseconds from the start of the narration, not a relative delay. Do not estimate spoken-word timing.");
                sb.AppendLine("- Stage the presentation across the narration: place each reveal, effect, and removal near the VTT cue for the words it supports. At most the first action should normally be at Position=0. Do not put every action at time 0; reuse a Position only when actions are intentionally simultaneous.");
                sb.AppendLine("- Coordinate the required graphics and varied action kinds with the narration cues. Use text and shapes for labels, structure, and emphasis—not as substitutes for useful imagery.");
                if (!usesCanvas) sb.AppendLine("- For each planned graphic visual, create the exact graphic sequencer child kind exposed by children.items. Its graphic asset must have a unique descriptive .png filename and a specific, generation-ready description of what the later graphic generator should create. Do not generate the image file in this workflow.");
            }

            PresentationSequencerGuidance.AppendForLayout(sb, _storyboardLayoutSummary, usesCanvas, "get_audio_sequencer_timing(audioScript)", "get_video_sequencer_timing()");

            // The same filtered list is later checked by FindMissingRequiredCommonProperties, so
            // the properties the prompt demands and the ones checked stay in step.
            var requiredCommonProperties = GetRequiredWritableCommonProperties();
            if (requiredCommonProperties.Count > 0)
            {
                sb.AppendLine("Writable common/global properties marked required must be present in the final storyboard JSON.");
                sb.AppendLine("Required common/global properties for this storyboard:");
                foreach (var property in requiredCommonProperties)
                {
                    sb.AppendLine("- " + BuildPropertyInstructionLine(property));
                }
            }

            sb.AppendLine("Text format rule: for every TextField property reported by layout information with textFormat='html', emit a useful HTML fragment in its stringProp value; use paragraphs, lists, strong and em where they improve structure or emphasis. Never use heading tags (h1-h6) in rich text: for a heading line write <p><strong>Heading</strong></p>. For textFormat='plainText', do not emit HTML tags.");
            sb.AppendLine("Source reference rule: Learner-facing text teaches the subject itself. Do not refer to the reference documents: no page, figure, table or section numbers, no citations or source notes, and no remarks about what a document does or does not say. State the information directly.");
            sb.AppendLine("Selector property rule: encode the selected option as { \"type\": \"string\", \"value\": \"<selected allowedValue>\" }. The option belongs in value, never in type.");
            sb.AppendLine("Graphic dimension rule: when a non-canvas Graphic property is reported with supportsAssetDimensions=true, its asset media object may include integer width and height as intended final pixel bounds. Width and height are independent, and zero is valid for an unspecified dimension, so one may be zero when only the other constraint is meaningful. Use positive values when meaningful bounds are known; do not invent arbitrary sizes or add these fields when the capability flag is absent.");
            sb.AppendLine("For graphics in ce.type='canvasElement', rectProp Dimensions remains authoritative for size and placement; asset media width/height must not replace the canvas Dimensions rect.");
            // Question steps are added after the general rules. Their numbers follow step 5, but
            // they are not in order with the lines that come before them.
            if (isQuestion)
            {
                sb.AppendLine("6) This storyboard is a question, so call get_question_specific_info().");
                sb.AppendLine(QuestionSpecificInfoProvider.GetGenerationGuidance());
                sb.AppendLine("If you use `storyboard range;`, call get_current_lesson_storyboards_json() and use only valid sbids returned for this lesson; never invent range IDs.");
            }
            // Canvas rules come from CanvasActionsJsonSummarizer.UsesCanvas. They include the tool
            // calls for layout, background and text measurement, plus the shape, text and line
            // endpoint rules.
            if (usesCanvas)
            {
                sb.AppendLine("7) Call get_canvas_layout_info() to get canvas-specific element types and associated action types with properties.");
                sb.AppendLine("8) " + CanvasBackgroundTool.Guidance);
                sb.AppendLine("Before finalizing canvas text layout, call measure_canvas_text with the exact planned canvas text element JSON, including Text, IsHtml, font properties and Dimensions.width. Use requiredHeight for its Dimensions.height. Size background shapes to contain that measured text plus the intended top/bottom padding, and place following elements below text.top + requiredHeight + the desired gap. Remeasure after changing the text, font or width. The tool measures only; no final automatic resizing is performed.");
                sb.AppendLine("Canvas dimensions rule: every ce.type='canvasElement' must have a useful Dimensions rect. For non-line elements, width and height must both be greater than zero; never use an all-zero or zero-size rect. For line shapes, Dimensions must define two distinct endpoints.");
                sb.AppendLine("Canvas authoring rule: when creating or editing canvas elements, keep text elements editable as text. Do not add borders, backgrounds, panels, cards, padding, margins, or decorative wrappers to text unless those exact properties are exposed by the canvas element layout. If the design needs a border, background, panel, card, highlight, or callout box, create editable canvas shape elements behind or around the text instead of styling the text element itself.");
                sb.AppendLine("Canvas text placement rule: do not create CSS padding or margins inside canvas text elements. Move the text element by changing its Dimensions left/top/width/height. If text needs visual breathing room inside a box, size and position the surrounding shape and the separate text element appropriately.");
                sb.AppendLine("Canvas text sizing rule: canvas authoring uses a 72-dpi visual scale. When setting inline CSS font-size for canvas text HTML, use pt-sized values that match the intended canvas size; do not use px-sized values for canvas text.");
                sb.AppendLine("Canvas text font rule: for non-HTML text elements, use boolProp UseCustomFont=true plus fontProp CustomFont when specifying family, size, color, bold, italic, or underline. Use #AARRGGBB format for CustomFont fontColor, for example #FF000000. Do not create fontProp Font; CanvasText ignores Font. For HTML text elements (IsHtml=true), do not use CustomFont or UseCustomFont; put supported font styling in the HTML instead.");
                sb.AppendLine("Canvas contrast rule: when placing text over a background image, colored shape, panel, highlight, or callout, choose a text color with strong contrast against the visible background. Prefer dark text on light fills and light text on dark fills. If contrast is weak, adjust the separate background shape/fill or the text color.");
                sb.AppendLine("Canvas graphic rule: canvas presentations must include instructionally meaningful canvas elements with ce.type='canvasElement' and DisplayType='graphic'. A normal multi-beat presentation requires at least two distinct graphics distributed across the sequence; a genuinely single-beat presentation still requires at least one. Use graphics for concrete people, places, objects, processes, or situations; reserve shapes for layout, grouping, highlights, and simple diagrams.");
                sb.AppendLine("Each generated canvas graphic element must include assetProp Graphic with a unique descriptive .png filename and a specific generation-ready description of what the image should depict. Also set AutosizeGraphic=true and KeepAspectRation=true, and give it useful Dimensions. The Graphic Factory (or the All graphics advanced setting) later uses the filename and description to create the actual image file.");
                sb.AppendLine("Canvas sequencing reference rule: a sequencer field reported by get_storyboard_layout_info() with propertyType='ceProp' must reference an existing canvas element. In JSON emit { \"type\": \"ceRef\", \"value\": { \"targetId\": \"<the exact id of the referenced ce.type=canvasElement child>\", \"targetType\": \"canvasElement\" } }. For showElement use this structure in its element property; use the same structure for target and replaceTarget when those fields apply. Never copy the storyboard sbid into targetId.");
                sb.AppendLine("Storyboard identity rule: sbid exists only as the root storyboard JSON property (and becomes the root XML attribute). Never create a child named sbid and never put sbid inside a ceRef/ceProp value.");
                sb.AppendLine("Canvas audio-presentation composition rule: do not manufacture a separate rectangle, card, panel, or background for every Show Element action. Use a small number of purposeful, reusable background/layout shapes only when they improve grouping or contrast. Let graphics and legible text appear directly on the stage when no background shape is needed.");
                sb.AppendLine("Canvas shape styling rule: use DisplayType=shape for shapes. ShapeType can be rectangle, circle, polygon, or line; for rectangles only, intProp CornerRadius rounds corners. Leave stroke color and stroke width at their defaults on every shape: do not set UseCustomColor, CustomColor, UseCustomWidth or CustomWidth unless the author explicitly asks for them. Each canvas action draws its shapes in its own style in the runtime (a hotspot, a drag item and a drop target each look different), so a shape that carries an action (ActionType) gets no custom styling at all. A custom fill (boolProp UseCustomFill=true with colorProp CustomFillColor in ARGB hex such as #FFE8F3F8) is only for decorative shapes, such as a panel or card behind text.");
                sb.AppendLine(LessonMediaSettings.PolygonRule);
                sb.AppendLine("Canvas line/arrow rule: for ShapeType=line, Dimensions is endpoint storage, not a bounding rectangle: left=X1, top=Y1, width=X2, height=Y2. Use ArrowEnds=End for a normal arrow pointing from X1/Y1 to X2/Y2. Example horizontal arrow from (120,360) to (860,360): Dimensions left=120 top=360 width=860 height=360. Do not set height to Y2-Y1 for line elements.");
            }
            sb.AppendLine("** You MUST NOT call get_storyboard_schema_json() unless get_example_storyboard_json() returns empty.  If you have an example, the example is the authoritative shape guide.");
            sb.AppendLine();
            sb.AppendLine("Output rules:");
            sb.AppendLine("- Return ONLY a single storyboard JSON object.");
            sb.AppendLine("- No markdown, no extra text.");
            sb.AppendLine("- Do NOT change sbid.");
            return sb.ToString();
        }

        private JSchema GetStoryboardSchema()
        {
            // Double-checked locking: the quick check skips the lock once the schema is loaded,
            // and the check inside the lock stops two threads from both loading it. A file or
            // parse error propagates to the caller.
            if (_sbSchema != null)
                return _sbSchema;

            lock (_schemaLock)
            {
                if (_sbSchema != null)
                    return _sbSchema;

                var schemaText = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AI/Resources/Storyboard.schema.json"));
                _sbSchema = JSchema.Parse(schemaText);
                return _sbSchema;
            }
        }

        private static bool ValidateWithDetails(JObject obj, JSchema schema, out string errorText)
        {
            // Serializes the object and reads it back through a validating reader so every schema
            // error is collected, not just the first. For example, two errors come out as two
            // lines of the form "- path: message".
            var errors = new System.Collections.Generic.List<ValidationError>();

            using (var sr = new StringReader(obj.ToString()))
            using (var jr = new JsonTextReader(sr))
            using (var validator = new JSchemaValidatingReader(jr)
            {
                Schema = schema
            })
            {
                validator.ValidationEventHandler += (s, a) => errors.Add(a.ValidationError);

                // The reader must be read to the end, because validation events fire only as
                // tokens are read.
                while (validator.Read())
                {
                    // drive the reader
                }
            }

            if (errors.Count == 0)
            {
                errorText = string.Empty;
                return true;
            }

            errorText = string.Join(
                "\n",
                errors.Select(e =>
                    "- " + e.Path + ": " + e.Message + ""
                ));

            return false;
        }

        /// <summary>
        /// Validation:
        /// 1) host parser validation using Storyboard.FromJson (authoritative)
        /// 2) schema validation for structured correctness/required fields when the parser throws
        /// Returns normalized JSON (persistence round-trip) when valid.
        /// </summary>
        private bool TryValidateStoryboardJson(
            string storyboardJson,
            out string normalizedJson,
            out string errors,
            out List<PropertyDefinition> missingRequiredCommonProperties)
        {
            // Each check in order returns false on the first failure, with its error text. The
            // host parser runs only after the JSON, required-field, canvas and sequencer checks
            // all pass.
            normalizedJson = string.Empty;
            errors = string.Empty;
            missingRequiredCommonProperties = new List<PropertyDefinition>();

            // Empty input fails before parsing, so the caller's error text is always filled in.
            if (string.IsNullOrWhiteSpace(storyboardJson))
            {
                errors = "Storyboard JSON was empty.";
                return false;
            }

            // Parse candidate JSON
            JToken token;
            string rawNormalized;
            string parseError;
            // A parse that tolerates loose JSON runs first. The normalized text it gives is
            // replaced further down by serializing the object after the collection types are
            // fixed.
            if (!JsonRepair.TryParseRobust(storyboardJson, out token, out rawNormalized, out parseError))
            {
                errors = "Storyboard JSON parse failed: " + parseError;
                return false;
            }

            var obj = token as JObject;
            // A top-level array or string fails here, which is why the caller turns "[" and quote
            // replies into a no-op first.
            if (obj == null)
            {
                errors = "Storyboard JSON must be a single storyboard JSON object.";
                return false;
            }

            CanvasActionsJsonSummarizer.LogCanvasElements(obj, "raw model JSON");

            string requiredErrors;
            if (!RequiredFieldsValidator.TryValidate(obj, _storyboardLayoutXml, out requiredErrors))
            {
                errors = "Required content validation failed:\n" + requiredErrors;
                return false;
            }

            string canvasErrors;
            if (!CanvasActionsJsonSummarizer.TryValidateCanvasContent(obj, _storyboardLayoutSummary, out canvasErrors))
            {
                errors = "Canvas validation failed:\n" + canvasErrors;
                return false;
            }

            string canvasElementErrors;
            if (!CanvasActionsJsonSummarizer.TryValidateCanvasElements(obj, out canvasElementErrors))
            {
                errors = "Canvas element validation failed:\n" + canvasElementErrors;
                return false;
            }

            string presentationSequenceErrors;
            if (!PresentationSequencerGuidance.TryValidateStoryboard(obj, _storyboardLayoutSummary, out presentationSequenceErrors))
            {
                errors = presentationSequenceErrors;
                return false;
            }

            // Changes obj in place before it is serialized, so the corrected child types are what
            // the host parser sees and what is returned.
            NormalizeCommonChildElementCollectionTypes(obj);

            // Make sure JToken is "clean" (strip weird whitespace, ensure stable formatting)
            rawNormalized = obj.ToString(Newtonsoft.Json.Formatting.None);

            // Required high-level property (schema has it, but keep hard fail for clarity)
            string title = ((string)obj["title"])?.Trim();
            // A title made only of whitespace fails here even if the rest of the storyboard is
            // valid.
            if (string.IsNullOrWhiteSpace(title))
            {
                errors = "Storyboard is missing a required 'title'.";
                return false;
            }

            // Host parser validation (authoritative)
            var aggregatedErrors = new List<string>();
            // Parser issues without an exception still fail. On success, the output is
            // re-serialized from the parsed storyboard, so the caller gets the persistence form of
            // the JSON.
            try
            {
                var sb = Storyboard.FromJson(rawNormalized, out List<string> parseIssues);

                if (parseIssues != null && parseIssues.Count > 0)
                {
                    aggregatedErrors.Add("Storyboard parsed with issues:");
                    aggregatedErrors.AddRange(parseIssues.Select(i => " - " + i));

                    errors = string.Join("\n", aggregatedErrors.Where(s => !string.IsNullOrWhiteSpace(s)));
                    return false;
                }

                // Normalized output
                normalizedJson = sb.ToJsonString(false, Newtonsoft.Json.Formatting.None);
                // If the round-tripped text cannot be parsed back, the pre-parse object is used
                // for the checks that follow.
                JObject normalizedValidationObject = null;
                try
                {
                    if (!string.IsNullOrWhiteSpace(normalizedJson))
                    {
                        normalizedValidationObject = JObject.Parse(normalizedJson);
                    }
                }
                catch
                {
                }

                CanvasActionsJsonSummarizer.LogCanvasElements(normalizedValidationObject ?? obj, "after Storyboard.FromJson round-trip");
                string postRoundTripCanvasElementErrors;
                if (!CanvasActionsJsonSummarizer.TryValidateCanvasElements(normalizedValidationObject ?? obj, out postRoundTripCanvasElementErrors))
                {
                    errors = "Canvas element validation failed after persistence round-trip:\n" + postRoundTripCanvasElementErrors;
                    return false;
                }
                // Missing required common properties do not fail validation. They are reported so
                // the caller can ask for a follow-up or raise a warning.
                missingRequiredCommonProperties = FindMissingRequiredCommonProperties(normalizedValidationObject ?? obj);

                return true;
            }
            catch (Exception ex)
            {
                aggregatedErrors.Add("Storyboard parse threw:");
                aggregatedErrors.Add(" - " + ex.Message);
            }

            // Schema validation (structured)
            try
            {
                // Runs only after the parser threw, to give structured details. Schema errors
                // replace the parser message. When the schema passes, the parser's exception text
                // is returned instead.
                var schema = GetStoryboardSchema();
                string schemaErrors;
                if (!ValidateWithDetails(obj, schema, out schemaErrors))
                {
                    errors = "Storyboard JSON failed schema validation:\n" + schemaErrors;
                    return false;
                }
            }
            catch (Exception ex)
            {
                aggregatedErrors.Add("Schema validation threw:");
                aggregatedErrors.Add(" - " + ex.Message);
            }

            errors = string.Join("\n", aggregatedErrors.Where(s => !string.IsNullOrWhiteSpace(s)));
            return false;
        }

        private List<PropertyDefinition> GetRequiredWritableCommonProperties()
        {
            // Only non-null, required, writable properties with a name count. With no common
            // layout the list is empty, and no properties are demanded or checked.
            return (_commonLayoutSummary?.properties ?? new List<PropertyDefinition>())
                .Where(property => property != null && property.required && property.isWritable && !string.IsNullOrWhiteSpace(property.propertyName))
                .ToList();
        }

        private void NormalizeCommonChildElementCollectionTypes(JObject storyboardObject)
        {
            // For each common child collection in the layout, finds its array at
            // properties.props[collection].value.children and sets each listed child's type to the
            // collection's property name. Every step is looked up case-insensitively, and a
            // missing step skips that collection.
            var props = GetPropertiesMap(storyboardObject);
            if (props == null || _commonLayoutSummary?.childElementCollections == null)
            {
                return;
            }

            foreach (var collection in _commonLayoutSummary.childElementCollections)
            {
                var collectionName = collection?.propertyName?.Trim();
                if (string.IsNullOrWhiteSpace(collectionName))
                {
                    continue;
                }

                var childrenToken = GetTokenPropertyCaseInsensitive(GetObjectPropertyCaseInsensitive(GetObjectPropertyCaseInsensitive(props, collectionName), "value"), "children") as JArray;
                if (childrenToken == null)
                {
                    continue;
                }

                // Both the real child names and the template names are accepted. When a collection
                // declares no child names, every child in its array gets the collection type.
                var expectedChildNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                foreach (var child in collection.children ?? Enumerable.Empty<ChildElementDefinition>())
                {
                    if (!string.IsNullOrWhiteSpace(child.propertyName))
                    {
                        expectedChildNames.Add(child.propertyName.Trim());
                    }
                    if (!string.IsNullOrWhiteSpace(child.templatePropertyName))
                    {
                        expectedChildNames.Add(child.templatePropertyName.Trim());
                    }
                }

                // For example, a "Warnings" collection with a child named "Warning" changes
                // {"name":"Warning","type":"WCNItem"} to type "Warnings". A child with another
                // name is left as it is.
                foreach (var childObject in childrenToken.OfType<JObject>())
                {
                    var childName = GetTokenPropertyCaseInsensitive(childObject, "name")?.ToString()?.Trim();
                    if (expectedChildNames.Count > 0 && !expectedChildNames.Contains(childName ?? string.Empty))
                    {
                        continue;
                    }
                    SetStringPropertyCaseInsensitive(childObject, "type", collectionName);
                }
            }
        }

        private List<PropertyDefinition> FindMissingRequiredCommonProperties(JObject storyboardObject)
        {
            var missing = new List<PropertyDefinition>();
            // Missing properties keep the order of the common layout, which is the order the
            // follow-up prompt and the warning list them in.
            var props = GetPropertiesMap(storyboardObject);

            foreach (var property in GetRequiredWritableCommonProperties())
            {
                if (!IsCommonPropertySatisfied(props, property))
                {
                    missing.Add(property);
                }
            }

            return missing;
        }

        private static JObject GetPropertiesMap(JObject storyboardObject)
        {
            // Follows properties.props case-insensitively and returns null when either level is
            // missing or is not an object.
            var propsWrapper = GetObjectPropertyCaseInsensitive(storyboardObject, "properties");
            return GetObjectPropertyCaseInsensitive(propsWrapper, "props");
        }

        private static JObject GetObjectPropertyCaseInsensitive(JObject source, string propertyName)
        {
            if (source == null || string.IsNullOrWhiteSpace(propertyName))
            {
                return null;
            }
            // Returns null when the key is missing or its value is not an object, so calls can be
            // chained with no null checks between them.
            return source.Properties()
                .FirstOrDefault(item => string.Equals(item.Name, propertyName, StringComparison.OrdinalIgnoreCase))
                ?.Value as JObject;
        }

        private static JToken GetTokenPropertyCaseInsensitive(JObject source, string propertyName)
        {
            if (source == null || string.IsNullOrWhiteSpace(propertyName))
            {
                return null;
            }
            return source.Properties()
                .FirstOrDefault(item => string.Equals(item.Name, propertyName, StringComparison.OrdinalIgnoreCase))
                ?.Value;
        }

        private static void SetStringPropertyCaseInsensitive(JObject source, string propertyName, string value)
        {
            if (source == null || string.IsNullOrWhiteSpace(propertyName))
            {
                return;
            }
            // An existing key keeps its casing and only its value changes. Otherwise the key is
            // added as given, and null is written as an empty string.
            var existing = source.Properties().FirstOrDefault(item => string.Equals(item.Name, propertyName, StringComparison.OrdinalIgnoreCase));
            if (existing != null)
            {
                existing.Value = value ?? string.Empty;
                return;
            }
            source[propertyName] = value ?? string.Empty;
        }

        private static bool IsCommonPropertySatisfied(JObject propsObject, PropertyDefinition property)
        {
            // A property counts as present only when its entry is an object with a type and a
            // non-null value. Arrays and objects must have content and strings must hold
            // non-whitespace text. Other tokens always count, so {"type":"int","value":0} is
            // present but {"type":"string","value":" "} is missing.
            if (propsObject == null || property == null || string.IsNullOrWhiteSpace(property.propertyName))
            {
                return false;
            }

            var entryObject = GetObjectPropertyCaseInsensitive(propsObject, property.propertyName);
            if (entryObject == null)
            {
                return false;
            }

            var typeToken = GetTokenPropertyCaseInsensitive(entryObject, "type");
            var valueToken = GetTokenPropertyCaseInsensitive(entryObject, "value");
            if (typeToken == null || valueToken == null || valueToken.Type == JTokenType.Null)
            {
                return false;
            }

            switch (valueToken.Type)
            {
                case JTokenType.Array:
                case JTokenType.Object:
                    return valueToken.HasValues;
                case JTokenType.String:
                    return !string.IsNullOrWhiteSpace(valueToken.ToString());
                default:
                    return true;
            }
        }

        private static string BuildPropertyInstructionLine(PropertyDefinition property)
        {
            // Gives one descriptive line for the prompt. For example, a property with name X,
            // caption Y, type string and values a and b becomes "X (Y) type=string
            // allowedValues=a, b", followed by " - " and the description when there is one. A
            // caption equal to the name, ignoring case, is left out.
            if (property == null)
            {
                return string.Empty;
            }

            var sb = new StringBuilder();
            sb.Append(property.propertyName ?? string.Empty);
            if (!string.IsNullOrWhiteSpace(property.caption) && !string.Equals(property.caption, property.propertyName, StringComparison.OrdinalIgnoreCase))
            {
                sb.Append(" (").Append(property.caption.Trim()).Append(")");
            }
            if (!string.IsNullOrWhiteSpace(property.propertyType))
            {
                sb.Append(" type=").Append(property.propertyType.Trim());
            }
            if (!string.IsNullOrWhiteSpace(property.textFormat))
            {
                sb.Append(" textFormat=").Append(property.textFormat.Trim());
            }
            if (property.allowedValues != null && property.allowedValues.Count > 0)
            {
                sb.Append(" allowedValues=").Append(string.Join(", ", property.allowedValues.Where(value => !string.IsNullOrWhiteSpace(value))));
            }
            if (!string.IsNullOrWhiteSpace(property.description))
            {
                sb.Append(" - ").Append(property.description.Trim());
            }

            return sb.ToString();
        }

        private static string BuildMissingRequiredCommonPropertiesWarning(IEnumerable<PropertyDefinition> properties)
        {
            // Names are trimmed and counted once, ignoring case. With no usable names the result
            // is empty, so the warning stays empty.
            var names = (properties ?? Enumerable.Empty<PropertyDefinition>())
                .Where(property => property != null && !string.IsNullOrWhiteSpace(property.propertyName))
                .Select(property => property.propertyName.Trim())
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();
            if (names.Count == 0)
            {
                return string.Empty;
            }

            return "Missing required common properties: " + string.Join(", ", names) + ".";
        }

        private static string StripOpenAICitations(string text)
        {
            // Null becomes empty, and whitespace-only text comes back unchanged. Otherwise every
            // match of the escaped pattern is removed.
            if (string.IsNullOrWhiteSpace(text))
                return text ?? string.Empty;
            return System.Text.RegularExpressions.Regex.Replace(
                text,
                "\\u3010\\d+(?::\\d+)?\\u2020[^\\u3011]+\\u3011",
                string.Empty);
        }
        private OpenAIResponseClient GetResponsesClientCached(string modelOrDeployment)
        {
            // A blank name uses the default. A miss creates the client through the session and
            // caches it under the trimmed name.
            string key = string.IsNullOrWhiteSpace(modelOrDeployment) ? _defaultModelOrDeployment : modelOrDeployment.Trim();
            if (_responsesByKey.TryGetValue(key, out OpenAIResponseClient client)) return client;
            client = _session.GetResponsesClient(key);
            _responsesByKey[key] = client;
            return client;
        }

        private static bool TryGetFunctionCalls(OpenAIResponse response, out List<FunctionCallResponseItem> calls)
        {
            // Function calls are collected in output order, and other item kinds are ignored. The
            // list is never null, and the method returns false when it is empty.
            calls = new List<FunctionCallResponseItem>();
            if (response == null || response.OutputItems == null) return false;

            foreach (var o in response.OutputItems)
            {
                if (o is FunctionCallResponseItem fc)
                    calls.Add(fc);
            }
            return calls.Count > 0;
        }

        private static string ExtractAssistantText(OpenAIResponse response)
        {
            // Text parts from every message item are joined with no separator. Null means no text
            // at all, which callers turn into an empty string.
            if (response == null || response.OutputItems == null) return null;

            var parts = new List<string>();

            foreach (var item in response.OutputItems)
            {
                if (item is MessageResponseItem msg && msg.Content != null)
                {
                    foreach (var c in msg.Content)
                    {
                        if (c != null && !string.IsNullOrEmpty(c.Text))
                            parts.Add(c.Text);
                    }
                }
            }

            return parts.Count > 0 ? string.Join("", parts) : null;
        }

        private static string ExtractStoryboardJsonBlock(string input)
        {
            if (string.IsNullOrWhiteSpace(input)) return string.Empty;

            // Remove code fences first
            string cleaned = input.Replace("```json", "").Replace("```", "").Replace("\r", "").Trim();

            // Find JSON object START
            int firstBrace = cleaned.IndexOf('{');
            // Code fence markers anywhere in the text are removed first. Then everything before
            // the first brace and after the last brace is cut, so "Here:\n```json\n{...}\n```"
            // becomes "{...}".
            if (firstBrace > 0)
                cleaned = cleaned.Substring(firstBrace).Trim();

            // Find JSON object END
            int lastBrace = cleaned.LastIndexOf('}');
            if (lastBrace >= 0 && lastBrace < cleaned.Length - 1)
                cleaned = cleaned.Substring(0, lastBrace + 1).Trim();

            return cleaned;
        }

        private static Dictionary<string, string> SafeParseArgs(string json)
        {
            var dict = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // Strings are stored unescaped and other values as raw JSON text, so a number argument
            // 3 becomes "3". A duplicate key keeps its last value, and a parse error gives an
            // empty map.
            if (string.IsNullOrWhiteSpace(json)) return dict;

            try
            {
                using (JsonDocument doc = JsonDocument.Parse(json))
                {
                    foreach (JsonProperty property in doc.RootElement.EnumerateObject())
                    {
                        dict[property.Name] = property.Value.ValueKind == JsonValueKind.String
                            ? property.Value.GetString()
                            : property.Value.GetRawText();
                    }
                }
            }
            catch { }

            return dict;
        }

        private static string GetArgsJson(FunctionCallResponseItem call)
        {
            if (call == null) return null;

            // The arguments property is found by trying several names in order. BinaryData is
            // turned into its text, any other value uses ToString, and a failure returns null.
            var t = call.GetType();

            var p = t.GetProperty("Arguments")
                 ?? t.GetProperty("FunctionArguments")
                 ?? t.GetProperty("Args");

            if (p == null) return null;

            object v = p.GetValue(call);
            if (v == null) return null;

            // Some SDK versions expose the arguments as BinaryData.
            try
            {
                if (v is string s) return s;

                var vt = v.GetType();
                if (vt.FullName == "System.BinaryData" || vt.Name == "BinaryData")
                {
                    var m = vt.GetMethod("ToString", Type.EmptyTypes);
                    if (m != null) return (string)m.Invoke(v, null);
                }

                return v.ToString();
            }
            catch
            {
                return null;
            }
        }

        private static string GetFunctionCallId(FunctionCallResponseItem call)
        {
            if (call == null) return null;

            // The first property found among the names decides the id. A value that is not a
            // string, or an empty string, gives null, and the tool loop then skips that call.
            var t = call.GetType();

            var p = t.GetProperty("CallId")
                 ?? t.GetProperty("ToolCallId")
                 ?? t.GetProperty("FunctionCallId")
                 ?? t.GetProperty("Id");

            var id = p?.GetValue(call) as string;
            return string.IsNullOrEmpty(id) ? null : id;
        }

        private static string BuildJsonReaderContext(string json, JsonReaderException ex, int radius = 180)
        {
            int line = ex.LinePosition;
            int idx = Math.Max(0, line - 1);
            int start = Math.Max(0, idx - radius);
            int len = Math.Min(json.Length - start, radius * 2);

            string window = json.Substring(start, len);

            return "Path: " + ex.Path + "\n" +
                   string.Format("Line: {0}, Pos: {1}\n", ex.LineNumber, ex.LinePosition) +
                   ex.Message + "\n\nContext:\n..." + window + "...\n" +
                   new string(' ', 3 + (idx - start)) + "^\n";
        }


        private string GetPreviousResponseId(string storyboardId)
        {
            // Blank ids return null without touching the LRU. Otherwise the storyboard moves to
            // the front even when it has no stored response yet.
            if (string.IsNullOrWhiteSpace(storyboardId)) return null;
            _prevResponseIdByStoryboard.TryGetValue(storyboardId, out var id);
            TouchLru(storyboardId);
            return id;
        }

        private void StorePreviousResponseId(string storyboardId, string responseId)
        {
            if (string.IsNullOrWhiteSpace(storyboardId)) return;

            // A blank response id removes the entry, so the next send for that storyboard is a
            // first turn. The LRU is still touched and pruned.
            if (string.IsNullOrWhiteSpace(responseId))
                _prevResponseIdByStoryboard.Remove(storyboardId);
            else
                _prevResponseIdByStoryboard[storyboardId] = responseId;

            TouchLru(storyboardId);
            PruneConversationCacheIfNeeded();
        }

        private void TouchLru(string storyboardId)
        {
            if (string.IsNullOrWhiteSpace(storyboardId)) return;

            // Find scans the list, so each touch costs time in proportion to the cache size. The
            // node is moved to the front and not copied.
            var node = _lru.Find(storyboardId);
            if (node != null)
            {
                _lru.Remove(node);
                _lru.AddFirst(node);
            }
            else
            {
                _lru.AddFirst(storyboardId);
            }
        }

        private void PruneConversationCacheIfNeeded()
        {
            // Evicts from the least recent end until the count fits. For example, with capacity
            // 25, touching a 26th storyboard removes the oldest id's response entry. Reference
            // sessions are not touched here.
            while (_lru.Count > _cacheCapacity)
            {
                var last = _lru.Last;
                if (last == null) break;

                var remove = last.Value;
                _lru.RemoveLast();
                _prevResponseIdByStoryboard.Remove(remove);
            }
        }

        private static string TryGetStringProperty(object obj, params string[] names)
        {
            if (obj == null) return null;

            var t = obj.GetType();

            foreach (var name in names)
            {
                var p = t.GetProperty(name);
                if (p != null && p.PropertyType == typeof(string))
                {
                    var v = p.GetValue(obj) as string;
                    if (!string.IsNullOrWhiteSpace(v)) return v;
                }
            }

            return null;
        }


        private static List<ResponseTool> BuildTools()
        {
            // Parameterless tools share an empty object schema with strict mode on. Only the
            // ancestor and audio tools declare required arguments. These names must match the
            // cases in ExecuteFunctionAsync, and the simulation, canvas background and text
            // measurement tools come from their own classes.
            return new List<ResponseTool>
            {
                // Handcrafted simulation reference for the selected simulation model.
                SimulationAuthoringReference.CreateTool(),
                ResponseTool.CreateFunctionTool(
                    "get_storyboard_layout_info",
                    "Returns layout metadata (JSON) for the current storyboard type. TextField properties include textFormat='html' or textFormat='plainText'; emit HTML fragments only for html fields.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    "get_common_layout_info",
                    "Returns CommonLayoutSummary (JSON) of global storyboard layout fields. For childElementCollections, each child's propertyName and type are the actual ce.name and ce.type tokens to emit in storyboard JSON/XML. templatePropertyName and layoutElementType are layout-template hints only.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),
                ResponseTool.CreateFunctionTool(
                    "get_canvas_layout_info",
                    "Returns a summary of the canvas element types and associated action types and their properties.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),


                CanvasBackgroundTool.CreateTool(),
                CanvasTextMeasurementTool.CreateTool(),

                ResponseTool.CreateFunctionTool(
                    "get_question_specific_info",
                    "Returns writable question-only properties and exact dependency rules for remediation and feedback. Call this for every question storyboard. RemediationType supports the canonical generated values 'extended messages;', 'storyboard range;', and 'extended messages;storyboard range;'.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    "get_example_storyboard_json",
                    "Returns an example storyboard of the current type in JSON format, built from its layout (placeholder values; follow its structure, not its content).",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),


                ResponseTool.CreateFunctionTool(
                    "get_current_lesson_storyboards_json",
                    "Returns the current lesson's storyboards array (JSON).",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    "get_storyboard_ancestor_context",
                    "Returns ancestor path titles/types/categories for a storyboard within the current lesson, plus menu-link context when applicable.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": { "sbid": { "type": "string" } },
  "required": ["sbid"],
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    "get_storyboard_schema_json",
                    "Returns the Storyboard JSON Schema that the final output must satisfy.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    "get_audio_sequencer_timing",
                    "Returns an existing VTT when available; otherwise transcribes the current audio without replacing it. Generates a new MP3 narration and VTT only when no usable audio exists.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {
    "audioScript": { "type": "string", "description": "Fallback narration script used only when the current storyboard has no readable existing VTT." }
  },
  "required": ["audioScript"],
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    "get_video_sequencer_timing",
                    "Returns an existing VTT when available; otherwise preserves the current video, extracts and transcribes its audio, and creates a VTT. It never generates or replaces video.",
                    BinaryData.FromString("""
{
  "type": "object",
  "properties": {},
  "additionalProperties": false
}
"""),
                    strictModeEnabled: true),
            };
        }

        /// <summary>
        /// Built once in the constructor and copied for each request, so per-request reference
        /// tools never build up here.
        /// </summary>
        private readonly System.Collections.Generic.List<ResponseTool> _baseTools;
        /// <summary>
        /// Replaced at the start of every send. It is read by the instruction, tool and dispatch
        /// steps of that send.
        /// </summary>
        private ReferenceToolSession _currentReferences;
        private readonly AudioSequencerGenerationTool _audioSequencerTool;
        private readonly CanvasBackgroundTool _canvasBackgroundTool;
        private readonly VideoSequencerGenerationTool _videoSequencerTool;

        /// <summary>
        /// Static because the schema it guards is static, so all instances use one lock.
        /// </summary>
        private static readonly object _schemaLock = new object();


        /// <summary>
        /// Serialized with default options, so the JSON keys are the lowercase property names as
        /// declared.
        /// </summary>
        private sealed class AncestorContextPayload
        {
            public AncestorContextNode current { get; set; }
            public System.Collections.Generic.List<AncestorContextNode> ancestors { get; set; }
        }

        private sealed class AncestorContextNode
        {
            public string sbid { get; set; }
            public string title { get; set; }
            public string sbType { get; set; }
            public string category { get; set; }

            /// <summary>
            /// A null storyboard gives a null node, and the category is written as its enum name.
            /// </summary>
            public static AncestorContextNode FromStoryboard(Impression.Persistence.Storyboard sb)
            {
                if (sb == null) return null;
                return new AncestorContextNode
                {
                    sbid = sb.SBID,
                    title = sb.Title,
                    sbType = sb.SBType,
                    category = sb.Category.ToString()
                };
            }
        }


    }
}
