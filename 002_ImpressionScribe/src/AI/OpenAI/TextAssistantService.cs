/*
 * Sends one authoring request to the OpenAI Responses API and returns the model's text, running
 * any function calls the model makes along the way. SendMessageAndRunAsync builds a user message
 * from reference guidance, attachments and the request, and takes its system text from the prompt
 * chosen in InitializeTextAssistantAsync. It then loops: reference tools run through
 * ReferenceToolSession, layout and simulation tools through ExecuteFunction. Each batch of outputs
 * is chained back onto the response that asked for it. If calls are still pending after 20 rounds
 * or an empty batch, a request with no tools forces plain text.
 */
using ICSharpCode.AvalonEdit.Utils;
using Impression.Persistence;
using OpenAI;
using OpenAI.Responses;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed class TextAssistantService
    {
        private readonly IAiSession _session;
        /// <summary>
        /// Rebuilt from the storyboard XML only when the storyboard ID changes, and returned as
        /// JSON by get_storyboard_layout_info.
        /// </summary>
        private LayoutSummary _storyboardLayoutSummary;
        private CommonLayoutSummary _commonLayoutSummary;
        /// <summary>
        /// Id of the response the next request chains from; null starts a fresh server-side
        /// conversation.
        /// </summary>
        private string _previousResponseId;
        private string _currentStoryboardID;

        /// <summary>
        /// Null when no reference session exists, either because none was started or because
        /// starting one failed.
        /// </summary>
        public ReferenceUseReport LastReferences
        {
            get { return _references?.Report; }
        }
        private ReferenceToolSession _references;

        private readonly List<ResponseTool> _baseTools;
        /// <summary>
        /// One Responses client per trimmed model or deployment name, compared case-insensitively,
        /// so "GPT-5" and "gpt-5" share a client.
        /// </summary>
        private readonly Dictionary<string, OpenAIResponseClient> _responsesByKey =
            new Dictionary<string, OpenAIResponseClient>(StringComparer.OrdinalIgnoreCase);

        private string _defaultModelOrDeployment = "gpt-5";
        private string _systemPrompt = string.Empty;

        public TextAssistantService(IAiSession session, string defaultModelOrDeployment = null)
        {
            _session = session ?? throw new ArgumentNullException(nameof(session));
            // A blank argument falls back to the session's default model; otherwise surrounding
            // whitespace is trimmed.
            _defaultModelOrDeployment = string.IsNullOrWhiteSpace(defaultModelOrDeployment) ?
                _session.DefaultModelOrDeployment : defaultModelOrDeployment.Trim();
            // Built once. Each request copies this list before adding simulation or reference
            // tools, so the shared list is never extended.
            _baseTools = BuildTools();
        }

        /// <summary>
        /// Completes synchronously. It loads the common layout summary from the CommonLayout
        /// project property (an empty string when unset) and picks an HTML or plain-text system
        /// prompt. Until it runs, the system prompt is empty.
        /// </summary>
        public Task InitializeTextAssistantAsync(bool generateHtml = false)
        {
            var xml = ProjectProperties.SbGeneral.GetString("CommonLayout", "");
            _commonLayoutSummary = CommonLayoutSummarizer.FromXml(xml);

            if (generateHtml)
            {
                _systemPrompt =
                    "You are an instructional content assistant for an educational authoring tool. " +
                    "The selected field expects HTML content for rich text rendering. " +
                    "Generate HTML that reflects the subject, and uses appropriate formatting such as <p>, <strong>, <ul>, or <em>. " +
                    "Avoid full HTML documents—return only inner content. Do not include explanations, scripts, or styling. Just raw HTML content.";
            }
            else
            {
                _systemPrompt =
                    "You are an instructional content assistant for an educational authoring tool. " +
                    "You generate raw text (not HTML) for courseware fields based on metadata, layout, and storyboard context. " +
                    "Use the meta tags in the layout to understand the intent of the text. Do not include that intent in the response. " +
                    "Return only the final raw text. Do not include explanation, formatting, or XML. " +
                    "If the user asks for a name, phrase, or simple fact, return only that—no full sentences, no explanations, and no extra formatting.";
            }

            return Task.CompletedTask;
        }

        /// <summary>
        /// The next request starts a new server-side conversation and a new reference session.
        /// </summary>
        public void FlushConversation()
        {
            _previousResponseId = null;
            _references = null;
        }

        /// <summary>
        /// Throws ArgumentException on blank input or when no storyboard is loaded. A null refFiles
        /// counts as no attachments. Returns an empty string when the final response holds no text.
        /// </summary>
        public async Task<string> SendMessageAndRunAsync(
            string userInput,
            IEnumerable<UploadedAssistantFile> refFiles,
            string model = null,
            ResponseReasoningEffortLevel reasoningLevel = default,
            CancellationToken token = default)
        {
            if (string.IsNullOrWhiteSpace(userInput))
                throw new ArgumentException("userInput cannot be null/empty.", nameof(userInput));

            if (StateData.Storyboard == null)
                throw new ArgumentException("Storyboard does not exist.");

            var allRefFiles = (refFiles ?? Enumerable.Empty<UploadedAssistantFile>()).ToList();

            string newStoryboardMessage = "";
            // On the first call, or after switching storyboards, the layout summary is rebuilt and
            // the model is told to fetch it again; the response chain itself is kept.
            if (string.IsNullOrEmpty(_currentStoryboardID) ||
                _currentStoryboardID != StateData.Storyboard.SBID)
            {
                _storyboardLayoutSummary = LayoutSummarizer.SummarizeStoryboardLayoutXml(
                    StateData.Storyboard.ToXmlString(includeIDs: true));
                _currentStoryboardID = StateData.Storyboard.SBID;
                newStoryboardMessage = "Storyboard has changed. You must call `get_storyboard_layout_info()`.";
                // Clearing the old session makes GetReferencesAsync keep the newly started one,
                // with this request recorded in its report, instead of reusing the previous one.
                _references = null;
            }

            // May be null when no reference session can be started; the request then proceeds
            // without reference tools or guidance.
            _references = await GetReferencesAsync(userInput, token).ConfigureAwait(false);

            var instructionParts = new List<string>();
            if (_references != null) instructionParts.Add(_references.Guidance(StateData.Storyboard.SBID));
            // With references, facts are limited to them and a missing fact must come back as the
            // literal CAN_NOT_FIND. Without references, the model answers from general knowledge.
            var instructions = instructionParts.Count > 0
                ? string.Join(Environment.NewLine, instructionParts)
                  + Environment.NewLine
                  + "For facts, use only these sources. If a fact the request needs is not in " +
                  "them, return exactly CAN_NOT_FIND."
                : "There are no references or files available. Answer from general knowledge.";

            var quickNote = QuickAttachments.Note(allRefFiles);
            if (quickNote.Length > 0) instructions += Environment.NewLine + quickNote;

            // Reference guidance, the storyboard-change notice and the request all travel in the
            // user message. The instructions variable is reassigned below to the system-level
            // text.
            var userParts =
                instructions + Environment.NewLine + Environment.NewLine +
                newStoryboardMessage + Environment.NewLine + Environment.NewLine +
                "Here is the user's instructions: " + Environment.NewLine +
                (userInput ?? string.Empty);

            var textPart = ResponseContentPart.CreateInputTextPart(userParts);

            var content = new List<ResponseContentPart> { textPart };
            // Pictures and documents from the attachments follow the text part inside the same
            // user message.
            content.AddRange(QuickAttachments.PictureParts(allRefFiles));
            content.AddRange(QuickAttachments.DocumentParts(allRefFiles));
            var input = new List<ResponseItem>
            {
                ResponseItem.CreateUserMessageItem(content)
            };

            var chosenModel = string.IsNullOrWhiteSpace(model) ? _defaultModelOrDeployment : model;

            var client = GetResponsesClientCached(chosenModel);

            // Counts as a simulation when the category is Simulation or when SBType contains
            // "simulation" in any case, e.g. SBType "Physics Simulation Lab".
            var isSimulationType = StateData.Storyboard != null &&
                (StateData.Storyboard.Category == StoryboardCategories.Simulation ||
                 !string.IsNullOrWhiteSpace(StateData.Storyboard.SBType) &&
                 StateData.Storyboard.SBType.IndexOf("simulation", StringComparison.OrdinalIgnoreCase) >= 0);
            // The system instructions are the chosen prompt plus the house style section, plus the
            // simulation contract text for simulation storyboards.
            instructions = _systemPrompt + HouseStyle.Section() +
                (isSimulationType ? Environment.NewLine + SimulationAuthoringReference.Instructions : string.Empty);

            var options = new ResponseCreationOptions
            {
                Instructions = instructions,
                PreviousResponseId = _previousResponseId
            };
            // If the service rejects the reasoning settings, as judged by
            // LooksLikeReasoningUnsupported, the same request is retried once with
            // ReasoningOptions removed. Every later request repeats this pattern.
            ReasoningHandler.MaybeAttachReasoning(chosenModel, options, reasoningLevel);

            var tools = new List<ResponseTool>(_baseTools);
            // The simulation guide tool is placed first in the list and reference tools are
            // appended last.
            if (isSimulationType)
                tools.Insert(0, SimulationAuthoringReference.CreateTool());
            if (_references != null)
                tools.AddRange(_references.Tools);

            foreach (var t in tools)
                options.Tools.Add(t);

            OpenAIResponse response;
            try
            {
                response = await client.CreateResponseAsync(input, options, token).ConfigureAwait(false);
            }
            catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
            {
                options.ReasoningOptions = null;
                response = await client.CreateResponseAsync(input, options, token).ConfigureAwait(false);
            }

            // guard is tested before it is incremented, so at most 20 rounds of tool execution
            // run. The loop ends earlier once a response contains no function calls.
            int guard = 0;
            while (guard++ < 20 && TryGetFunctionCalls(response, out var calls))
            {
                var outputs = new List<ResponseItem>(calls.Count);
                // Each call id receives exactly one output; calls with no id or a repeated id are
                // skipped.
                var seenIds = new HashSet<string>(StringComparer.Ordinal);

                foreach (var call in calls)
                {
                    var callId = GetFunctionCallId(call);
                    if (string.IsNullOrEmpty(callId)) continue;
                    if (!seenIds.Add(callId)) continue;

                    string jsonStr;
                    // Names owned by the reference session take precedence. Everything else goes
                    // to ExecuteFunction, which answers unknown names with "Unsupported
                    // function.".
                    if (_references != null && _references.Handles(call.FunctionName))
                        jsonStr = await _references.ExecuteAsync(call.FunctionName, GetArgsJson(call), token).ConfigureAwait(false);
                    else
                        jsonStr = ExecuteFunction(call, refFiles, token);

                    // A null result is sent as an empty string, so every answered call still gets
                    // an output item.
                    outputs.Add(ResponseItem.CreateFunctionCallOutputItem(callId, jsonStr ?? string.Empty));
                }

                // With nothing to send, the loop stops and the remaining calls go to the
                // finalization step.
                if (outputs.Count == 0) break;

                // Follow-ups send only the function outputs, chained to the response that
                // requested them, and repeat the instructions and the full tool list.
                var followOpts = new ResponseCreationOptions
                {
                    PreviousResponseId = response.Id,
                    Instructions = instructions
                };
                foreach (var t in tools) followOpts.Tools.Add(t);
                ReasoningHandler.MaybeAttachReasoning(chosenModel, followOpts, reasoningLevel);

                try
                {
                    response = await client.CreateResponseAsync(outputs, followOpts, token).ConfigureAwait(false);
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    followOpts.ReasoningOptions = null;
                    response = await client.CreateResponseAsync(outputs, followOpts, token).ConfigureAwait(false);
                }
            }

            // Records the chain when the loop ended on a plain answer. When calls remain, the
            // finalization below sets it instead.
            if (!TryGetFunctionCalls(response, out _))
                _previousResponseId = response?.Id;
            else
                _previousResponseId = null;

            if (TryGetFunctionCalls(response, out var pending))
            {
                // No tools are attached, so the model has to answer in text; each pending call gets
                // an output saying no more tools are available.
                var pendingOutputs = new List<ResponseItem>();
                // Removes duplicate and empty ids the same way the main loop does.
                var pendingIds = new HashSet<string>(StringComparer.Ordinal);
                foreach (var call in pending)
                {
                    var pendingId = GetFunctionCallId(call);
                    if (!string.IsNullOrEmpty(pendingId) && pendingIds.Add(pendingId))
                        pendingOutputs.Add(ResponseItem.CreateFunctionCallOutputItem(
                            pendingId, "{\"error\":\"No more tool calls are available.\"}"));
                }

                // When no pending call can be answered, the request is sent again on the chain it
                // started from.
                var finalOpts = new ResponseCreationOptions
                {
                    PreviousResponseId = pendingOutputs.Count > 0 ? response.Id : options.PreviousResponseId,
                    Instructions = instructions
                };

                // Sent as the last user message, after any call outputs.
                var finalizer =
                    "FINALIZATION (no tools available)\r\n" +
                    "Return ONLY the final text for the Impression system.";

                var finalInput = new List<ResponseItem>(pendingOutputs);
                // The original user message is included here because the fallback chain does not
                // yet contain this request.
                if (pendingOutputs.Count == 0) finalInput.AddRange(input);
                finalInput.Add(
                    ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
                    {
                        ResponseContentPart.CreateInputTextPart(finalizer)
                    }));

                try
                {
                    response = await client.CreateResponseAsync(finalInput, finalOpts, token).ConfigureAwait(false);
                }
                catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
                {
                    finalOpts.ReasoningOptions = null;
                    response = await client.CreateResponseAsync(finalInput, finalOpts, token).ConfigureAwait(false);
                }

                // The chain now follows the finalization response, even if that response still
                // contains function calls.
                _previousResponseId = response?.Id;
            }

            // Only message text is returned; any function calls left in the response are ignored.
            return ExtractAssistantText(response) ?? string.Empty;
        }

        /// <summary>
        /// Starts a reference session for the current lesson ID, which is null when no lesson is
        /// loaded. Cancellation propagates; any other failure is traced as a warning and yields
        /// null. If the new session has the same DocumentKey as the current one, the current
        /// session is kept along with its report. Otherwise the request text is recorded on the new
        /// session's report.
        /// </summary>
        private async Task<ReferenceToolSession> GetReferencesAsync(string request, CancellationToken token)
        {
            ReferenceToolSession session;
            try
            {
                session = await ReferenceToolSession.StartAsync(
                    StateData.Lesson?.LessonID, token).ConfigureAwait(false);
            }
            catch (OperationCanceledException) { throw; }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.TraceWarning("[References] " + ex.Message);
                return null;
            }
            if (session == null) return null;
            if (_references != null &&
                _references.DocumentKey == session.DocumentKey) return _references;
            session.Report.Request = request;
            return session;
        }

        /// <summary>
        /// Both tools take no arguments: strict mode with an empty-object schema that forbids extra
        /// properties.
        /// </summary>
        private List<ResponseTool> BuildTools()
        {
            var tools = new List<ResponseTool>
            {
                ResponseTool.CreateFunctionTool(
                    functionName: "get_storyboard_layout_info",
                    functionDescription: "Returns layout metadata for the current storyboard type.",
                    functionParameters: BinaryData.FromString("\r\n{\r\n  \"type\": \"object\",\r\n  \"properties\": {},\r\n  \"additionalProperties\": false\r\n}"),
                    strictModeEnabled: true
                ),

                ResponseTool.CreateFunctionTool(
                    functionName: "get_common_layout_info",
                    functionDescription: "Returns CommonLayoutSummary (JSON) of global storyboard layout fields. Structure: category, schemaVersion, properties[], childElementCollections[]. Collections include collectionType, path, children[]; children include path, properties[]. Each property provides propertyName, caption, description, controlType, propertyType, optional allowedValues (for Lists), path, isWritable, required. Interpret description as the spec; reference fields by path; write only where isWritable=true; fill all required and, when possible, non-required fields to maximize quality; for Lists, choose from allowedValues.",
                    functionParameters: BinaryData.FromString("\r\n{\r\n  \"type\": \"object\",\r\n  \"properties\": {},\r\n  \"additionalProperties\": false\r\n}"),
                    strictModeEnabled: true
                ),
            };

            return tools;
        }

        /// <summary>
        /// Returns null when the dictionary is null or lacks the key.
        /// </summary>
        private string SafeGetArg(Dictionary<string, string> dict, string key)
            => (dict != null && dict.TryGetValue(key, out var v)) ? v : null;

        /// <summary>
        /// Serves the local tools by name. Arguments are parsed and logged to the console, but none
        /// of these tools reads them.
        /// </summary>
        private string ExecuteFunction(FunctionCallResponseItem call, IEnumerable<UploadedAssistantFile> refFiles, CancellationToken token)
        {
            if (call == null) return null;

            string argsJson = GetArgsJson(call);
            var args = SafeParseArgs(argsJson);
            if (args == null)
                return "Invalid function arguments.";

            Console.WriteLine($"[Tool] {call.FunctionName}({JsonSerializer.Serialize(args)})");

            switch (call.FunctionName)
            {
                case SimulationAuthoringReference.ToolName:
                    return SimulationAuthoringReference.Read();

                case "get_storyboard_layout_info":
                    // SendMessageAndRunAsync builds this summary before any tool call, so it
                    // reflects the storyboard of the current request.
                    return JsonSerializer.Serialize(_storyboardLayoutSummary);
                case "get_common_layout_info":
                    if (_commonLayoutSummary == null) return "{\"error\":\"Common layout not set.\"}";
                    return JsonSerializer.Serialize(_commonLayoutSummary);

                default:
                    return "Unsupported function.";
            }
        }

        private OpenAIResponseClient GetResponsesClientCached(string modelOrDeployment)
        {
            // Blank names map to the default model. Otherwise the trimmed name is the key, so "
            // gpt-5 " and "gpt-5" hit the same entry.
            var key = string.IsNullOrWhiteSpace(modelOrDeployment) ? _defaultModelOrDeployment : modelOrDeployment.Trim();
            if (_responsesByKey.TryGetValue(key, out var c)) return c;

            c = _session.GetResponsesClient(key);
            _responsesByKey[key] = c;
            return c;
        }

        /// <summary>
        /// Flattens a JSON object into name/value strings: string values are unwrapped and other
        /// values are kept as raw JSON, e.g. {"a":"x","n":3} gives a=x and n=3. Names compare
        /// case-insensitively, and a later duplicate overwrites an earlier one. Blank input,
        /// invalid JSON or a non-object root yields an empty dictionary.
        /// </summary>
        private static Dictionary<string, string> SafeParseArgs(string json)
        {
            var dict = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (string.IsNullOrWhiteSpace(json)) return dict;

            try
            {
                using var doc = JsonDocument.Parse(json);
                foreach (var p in doc.RootElement.EnumerateObject())
                {
                    dict[p.Name] = (p.Value.ValueKind == JsonValueKind.String)
                        ? p.Value.GetString()
                        : p.Value.GetRawText();
                }
            }
            catch
            {
            }

            return dict;
        }

        /// <summary>
        /// Reads the arguments by reflection, trying Arguments, FunctionArguments and Args in that
        /// order. A string is returned as is, a BinaryData value goes through its parameterless
        /// ToString (which decodes the bytes as UTF-8), and anything else uses ToString. Any
        /// exception yields null.
        /// </summary>
        private static string GetArgsJson(object call)
        {
            if (call == null) return null;

            var t = call.GetType();
            var prop =
                t.GetProperty("Arguments") ??
                t.GetProperty("FunctionArguments") ??
                t.GetProperty("Args");

            if (prop == null) return null;

            var val = prop.GetValue(call);
            if (val == null) return null;

            try
            {
                if (val is string s) return s;

                var bdType = val.GetType();
                if (bdType.FullName == "System.BinaryData" || bdType.Name == "BinaryData")
                {
                    var toStr = bdType.GetMethod("ToString", Type.EmptyTypes);
                    if (toStr != null)
                        return (string)toStr.Invoke(val, null);
                }

                return val.ToString();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// The out list is always allocated, so callers get an empty list rather than null. The
        /// result is true only when at least one function call was found.
        /// </summary>
        private bool TryGetFunctionCalls(OpenAIResponse response, out List<FunctionCallResponseItem> calls)
        {
            calls = new List<FunctionCallResponseItem>();
            if (response == null || response.OutputItems == null) return false;

            foreach (var item in response.OutputItems)
            {
                if (item is FunctionCallResponseItem fc) calls.Add(fc);
            }

            return calls.Count > 0;
        }

        /// <summary>
        /// Tries CallId, ToolCallId, FunctionCallId and then Id. The first property that exists is
        /// used even if its value is empty or not a string; in that case null is returned without
        /// trying the next name.
        /// </summary>
        private string GetFunctionCallId(FunctionCallResponseItem call)
        {
            if (call == null) return null;
            var t = call.GetType();

            var prop =
                t.GetProperty("CallId") ??
                t.GetProperty("ToolCallId") ??
                t.GetProperty("FunctionCallId") ??
                t.GetProperty("Id");

            var id = prop?.GetValue(call, null) as string;
            if (!string.IsNullOrEmpty(id)) return id;

            return null;
        }

        /// <summary>
        /// Joins the text of every part of every message item in output order, with no separator.
        /// Returns null when no part has text.
        /// </summary>
        private string ExtractAssistantText(OpenAIResponse response)
        {
            if (response == null || response.OutputItems == null) return null;

            var texts = new List<string>();
            foreach (var item in response.OutputItems)
            {
                if (item is MessageResponseItem msg && msg.Content != null)
                {
                    foreach (var part in msg.Content)
                    {
                        if (part != null && !string.IsNullOrEmpty(part.Text))
                            texts.Add(part.Text);
                    }
                }
            }

            return texts.Count > 0 ? string.Join("", texts) : null;
        }
    }
}
