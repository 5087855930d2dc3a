/*
 * Runs one lesson-generation request against the OpenAI Responses API in one of several modes and
 * turns the outcome into a LessonServiceResult. GenerateLessonWorkflowCoreAsync resets per-run
 * state, picks the model and client, starts references and then branches. Add to Lesson asks
 * GenerateAddToLessonStoryboardsAsync for new storyboard objects, inserts them and enhances only
 * those; Pass 2 only enhances the current lesson; the remaining modes run
 * GenerateLessonPass1Async, and TwoPass follows it with a Pass 2 enhancement. The branches share
 * instance fields with the tool loop: _toolWorkingLesson, _toolUpdatedAnyStoryboard, the four
 * storyboard status collections, _previousResponseId and _modelCallsThisRun. A run that updates
 * nothing is logged and raised as an InvalidOperationException instead of being returned.
 */
using Impression.Persistence;
using OpenAI;
using OpenAI.Embeddings;
using OpenAI.Files;
using OpenAI.Responses;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed partial class LessonResponsesService
    {
        // -------------------------
        // TWO-PASS WORKFLOW
        // -------------------------
        private async Task<LessonServiceResult> GenerateLessonWorkflowCoreAsync(
            string userInput,
            IEnumerable<UploadedAssistantFile> refFiles,
            string model,
            ReasoningOption reasoningOption,
            LessonAssistant.LessonGenerationMode mode,
            LessonAssistant.AddToLessonRequest addToLessonRequest = null,
            string invalidResponseHintFromAssistant = null,
            IProgress<string> logProgress = null,
            IProgress<string> busyProgress = null,
            CancellationToken token = default(CancellationToken))
        {
            // The counter and failure text are reset first, so the model-call total and any
            // failure message reported at the end describe only this run.
            _modelCallsThisRun = 0;
            _lastGenerationFailure = string.Empty;
            BeginRunDiagnostics();

            var result = new LessonServiceResult();
            // Routes this run's progress: Log goes only to logProgress, Busy only to busyProgress,
            // and LogAndBusy to both; either sink may be null. It is stored in a field so other
            // methods can report during the run, and the finally block clears it.
            _reportCurrentRun = (message, target) =>
            {
                if (target == ReportTarget.Log || target == ReportTarget.LogAndBusy)
                    logProgress?.Report(message);

                if (target == ReportTarget.Busy || target == ReportTarget.LogAndBusy)
                    busyProgress?.Report(message);
            };

            try
            {
                // Checked before any reference lookup or model call, so a project whose storyboard
                // layouts have not loaded fails fast with a user-facing message and no request is
                // sent.
                if (_layoutSummaries == null || _layoutSummaries.Count == 0)
                {
                    Logger.LogText(
                        "Lesson generation rejected before request: no storyboard " +
                        "layouts were loaded.");

                    throw new InvalidOperationException(
                        "Lesson generation cannot start because the project's storyboard " +
                        "templates are not loaded. Wait for the project to finish loading, " +
                        "reopen the Lesson Assistant, and try again.");
                }

                string chosenModel;

                // A null, empty or whitespace-only model falls back to the default deployment;
                // otherwise surrounding whitespace is trimmed, so " m " and "m" select the same
                // cached client.
                if (string.IsNullOrWhiteSpace(model))
                {
                    chosenModel = _defaultModelOrDeployment;
                }
                else
                {
                    chosenModel = model.Trim();
                }

                // The continuity scope and the client both receive the resolved name, so they must
                // come after the fallback above.
                BeginContinuityScope(chosenModel);

                var client =
                    GetResponsesClientCached(chosenModel);

                _currentGenMode = mode;

                EnsureRunId();

                // Started with consultOnly false before the mode branch; the Pass 1 and Add to
                // Lesson prompts read the shared _references field for guidance and extra tools,
                // and leave both out when it is null.
                _references =
                    await StartReferencesAsync(
                        userInput,
                        consultOnly: false,
                        token: token);

                // Left null when no reference session was started.
                result.References = _references?.Report;

                // Add to Lesson requires both a loaded lesson and a resolved placement; missing
                // either one throws before any model call is made.
                if (mode == LessonAssistant.LessonGenerationMode.AddToLesson)
                {
                    if (StateData.Lesson == null)
                    {
                        throw new InvalidOperationException(
                            "StateData.Lesson is not initialized.");
                    }

                    if (addToLessonRequest == null)
                    {
                        throw new InvalidOperationException(
                            "Add to Lesson placement was not resolved.");
                    }

                    // The Add to Lesson operation is deliberately independent of any
                    // prior Pass 1 conversation. The current lesson remains available
                    // through the work-in-progress tool, while the previous response
                    // id is cleared so its context cannot dominate or pollute this
                    // independent authoring turn.
                    _previousResponseId = null;

                    if (_trace != null && _trace.Mode != AiTraceMode.Off)
                    {
                        _trace.WriteLine(
                            "[ADD_TO_LESSON_CONTINUITY] " +
                            "Starting an independent response turn.");
                    }

                    logProgress?.Report("Add to Lesson: generating new storyboards...");
                    busyProgress?.Report("Add to Lesson: generating new storyboards...");

                    // These collections are instance fields that outlive a run, so each branch
                    // clears them; entries from an earlier run would otherwise be copied into this
                    // result.
                    _storyboardUpdateWarnings.Clear();
                    _updatedStoryboardSbids.Clear();
                    _failedStoryboardSbids.Clear();
                    _partialStoryboardSbids.Clear();

                    // The new storyboards are inserted into and enhanced on the live
                    // StateData.Lesson object, not a clone.
                    _toolWorkingLesson = StateData.Lesson;
                    _toolUpdatedAnyStoryboard = false;

                    // The lambda repeats the Log/Busy routing of _reportCurrentRun for the
                    // callee's report parameter.
                    List<Storyboard> generatedStoryboards =
                        await GenerateAddToLessonStoryboardsAsync(
                            client,
                            chosenModel,
                            userInput,
                            refFiles,
                            addToLessonRequest,
                            reasoningOption,
                            (message, target) =>
                            {
                                if (target == ReportTarget.Log ||
                                    target == ReportTarget.LogAndBusy)
                                {
                                    logProgress?.Report(message);
                                }

                                if (target == ReportTarget.Busy ||
                                    target == ReportTarget.LogAndBusy)
                                {
                                    busyProgress?.Report(message);
                                }
                            },
                            token);

                    // Null or empty output is rejected before ApplyAddToLessonStoryboards runs, so
                    // no generated storyboard reaches the lesson.
                    if (generatedStoryboards == null || generatedStoryboards.Count == 0)
                    {
                        Logger.LogText(
                            "Lesson generation rejected: The assistant did not return " +
                            "any new storyboards to add. No generated content was applied.");

                        throw new InvalidOperationException(
                            "The assistant did not return any new storyboards to add. " +
                            "No generated content was applied.");
                    }

                    // The sbids returned here are both reported to the caller and handed to Pass 2
                    // as the only storyboards it should enhance.
                    string[] addedSbids =
                        ApplyAddToLessonStoryboards(
                            _toolWorkingLesson,
                            generatedStoryboards,
                            addToLessonRequest);

                    result.AddedStoryboardSbids.AddRange(addedSbids);

                    logProgress?.Report("Add to Lesson: enhancing new storyboards...");
                    busyProgress?.Report("Add to Lesson: enhancing new storyboards...");

                    // Passing addedSbids limits enhancement to the inserted storyboards; the
                    // TwoPass branch passes null instead.
                    Lesson updatedLesson =
                        await EnhanceStoryboardsPass2Async(
                            _toolWorkingLesson,
                            userInput,
                            chosenModel,
                            reasoningOption,
                            (message, target) =>
                            {
                                if (target == ReportTarget.Log ||
                                    target == ReportTarget.LogAndBusy)
                                {
                                    logProgress?.Report(message);
                                }

                                if (target == ReportTarget.Busy ||
                                    target == ReportTarget.LogAndBusy)
                                {
                                    busyProgress?.Report(message);
                                }
                            },
                            token,
                            addedSbids);

                    // A null lesson from Pass 2 yields empty JSON, which makes the result invalid
                    // below.
                    result.LessonJson =
                        updatedLesson?.ToJsonString(
                            indent: true,
                            format: false) ?? string.Empty;

                    // Unlike the other branches, validity here depends only on non-empty JSON, and
                    // an invalid result is returned rather than thrown.
                    result.IsValid =
                        !string.IsNullOrWhiteSpace(result.LessonJson);

                    result.ValidationErrors = string.Empty;

                    result.StoryboardWarnings.AddRange(
                        _storyboardUpdateWarnings);

                    // Failed and partially updated storyboards are converted to user-facing names,
                    // while fully updated storyboards are copied as raw sbids.
                    result.FailedStoryboardSbids.AddRange(
                        GetStoryboardUserFacingNames(_failedStoryboardSbids));

                    result.PartiallyUpdatedStoryboardSbids.AddRange(
                        GetStoryboardUserFacingNames(_partialStoryboardSbids));

                    result.FullyUpdatedStoryboardSbids.AddRange(
                        _updatedStoryboardSbids);

                    result.TotalModelCalls = _modelCallsThisRun;
                    return result;
                }

                // Pass 2 only skips generation and enhances the lesson already loaded, reusing the
                // cached client.
                if (mode == LessonAssistant.LessonGenerationMode.Pass2Only)
                {
                    if (StateData.Lesson == null)
                        throw new InvalidOperationException("StateData.Lesson is not initialized.");

                    _storyboardUpdateWarnings.Clear();
                    _updatedStoryboardSbids.Clear();
                    _failedStoryboardSbids.Clear();
                    _partialStoryboardSbids.Clear();

                    logProgress?.Report("Pass 2 only: enhancing storyboards in the CURRENT lesson...");
                    busyProgress?.Report("Pass 2 only: enhancing storyboards in the CURRENT lesson...");

                    _toolWorkingLesson = StateData.Lesson;
                    _toolUpdatedAnyStoryboard = false;

                    Lesson pass2Lesson =
                        await EnhanceCurrentLessonPass2OnlyAsync(
                            client,
                            _toolWorkingLesson,
                            userInput,
                            chosenModel,
                            reasoningOption,
                            (message, target) =>
                            {
                                if (target == ReportTarget.Log || target == ReportTarget.LogAndBusy)
                                    logProgress?.Report(message);
                                if (target == ReportTarget.Busy || target == ReportTarget.LogAndBusy)
                                    busyProgress?.Report(message);
                            },
                            token);

                    result.LessonJson = pass2Lesson?.ToJsonString(indent: true, format: false) ?? string.Empty;
                    // Success needs at least one fully or partially updated storyboard; a run
                    // where every storyboard failed, or none was touched, is invalid.
                    bool pass2UpdatedAnyStoryboard =
                        _updatedStoryboardSbids.Count > 0 || _partialStoryboardSbids.Count > 0;
                    result.IsValid =
                        !string.IsNullOrWhiteSpace(result.LessonJson) &&
                        pass2UpdatedAnyStoryboard;
                    result.ValidationErrors =
                        result.IsValid
                            ? string.Empty
                            : "The assistant finished without updating any storyboards. " +
                              "No generated content was applied.";

                    // Rejection throws before the status lists are copied, so callers see only the
                    // exception text.
                    if (!result.IsValid)
                    {
                        Logger.LogText("Lesson generation rejected: " +
                            result.ValidationErrors);
                        throw new InvalidOperationException(result.ValidationErrors);
                    }
                    result.StoryboardWarnings.AddRange(_storyboardUpdateWarnings);
                    result.FailedStoryboardSbids.AddRange(GetStoryboardUserFacingNames(_failedStoryboardSbids));
                    result.PartiallyUpdatedStoryboardSbids.AddRange(GetStoryboardUserFacingNames(_partialStoryboardSbids));
                    result.FullyUpdatedStoryboardSbids.AddRange(_updatedStoryboardSbids);
                    result.TotalModelCalls = _modelCallsThisRun;
                    return result;
                }

                // Every mode not handled above runs Pass 1; TwoPass continues into Pass 2
                // afterwards.
                logProgress?.Report("Pass 1: generating lesson...");
                busyProgress?.Report("Pass 1: generating lesson...");
                _storyboardUpdateWarnings.Clear();
                _updatedStoryboardSbids.Clear();
                _failedStoryboardSbids.Clear();
                _partialStoryboardSbids.Clear();
                string pass1 =
                    await GenerateLessonPass1Async(
                        client,
                        chosenModel,
                        userInput,
                        refFiles,
                        reasoningOption,
                        (message, target) =>
                        {
                            if (target == ReportTarget.Log || target == ReportTarget.LogAndBusy)
                                logProgress?.Report(message);
                            if (target == ReportTarget.Busy || target == ReportTarget.LogAndBusy)
                                busyProgress?.Report(message);
                        },
                        token);

                // A null Pass 1 result becomes an empty string, which fails the validity checks
                // below.
                result.LessonJson = pass1 ?? string.Empty;
                result.StoryboardWarnings.AddRange(_storyboardUpdateWarnings);
                result.FailedStoryboardSbids.AddRange(GetStoryboardUserFacingNames(_failedStoryboardSbids));
                result.PartiallyUpdatedStoryboardSbids.AddRange(GetStoryboardUserFacingNames(_partialStoryboardSbids));
                result.FullyUpdatedStoryboardSbids.AddRange(_updatedStoryboardSbids);

                // A mode other than TwoPass stops after Pass 1 and is judged by
                // _toolUpdatedAnyStoryboard, which Pass 1 resets before its tool loop. The error
                // text prefers _lastGenerationFailure, which Pass 1 fills when no storyboard was
                // updated.
                if (mode != LessonAssistant.LessonGenerationMode.TwoPass)
                {
                    result.IsValid =
                        !string.IsNullOrWhiteSpace(result.LessonJson) &&
                        _toolUpdatedAnyStoryboard;
                    result.ValidationErrors =
                        result.IsValid
                            ? string.Empty
                            : string.IsNullOrWhiteSpace(_lastGenerationFailure)
                                ? "The assistant finished without updating any storyboards. No generated content was applied."
                                : _lastGenerationFailure;
                    if (!result.IsValid)
                    {
                        Logger.LogText("Lesson generation rejected: " +
                            result.ValidationErrors);
                        throw new InvalidOperationException(result.ValidationErrors);
                    }
                    // Structure warnings are computed from the working lesson that Pass 1's tools
                    // wrote into.
                    result.StoryboardWarnings.AddRange(CheckLessonStructure(_toolWorkingLesson));
                    result.TotalModelCalls = _modelCallsThisRun;
                    return result;
                }

                logProgress?.Report("Pass 2: enhancing storyboards...");
                busyProgress?.Report("Pass 2: enhancing storyboards...");
                // Pass 2 works on StateData.Lesson with the update flag reset; the status
                // collections are not cleared again here, so they still hold anything recorded
                // since the clear before Pass 1.
                _toolWorkingLesson = StateData.Lesson;
                _toolUpdatedAnyStoryboard = false;

                Lesson finalLesson =
                    await EnhanceStoryboardsPass2Async(
                        _toolWorkingLesson,
                        userInput,
                        chosenModel,
                        reasoningOption,
                        (message, target) =>
                        {
                            if (target == ReportTarget.Log || target == ReportTarget.LogAndBusy)
                                logProgress?.Report(message);
                            if (target == ReportTarget.Busy || target == ReportTarget.LogAndBusy)
                                busyProgress?.Report(message);
                        },
                        token,
                        null);

                result.LessonJson = finalLesson?.ToJsonString(indent: true, format: false) ?? string.Empty;
                // Each result list already holds the copies taken right after Pass 1, so it is
                // cleared before the collections are copied again; without the clears those
                // entries would appear twice.
                result.StoryboardWarnings.Clear();
                result.StoryboardWarnings.AddRange(_storyboardUpdateWarnings);
                result.FailedStoryboardSbids.Clear();
                result.FailedStoryboardSbids.AddRange(GetStoryboardUserFacingNames(_failedStoryboardSbids));
                result.PartiallyUpdatedStoryboardSbids.Clear();
                result.PartiallyUpdatedStoryboardSbids.AddRange(GetStoryboardUserFacingNames(_partialStoryboardSbids));
                result.FullyUpdatedStoryboardSbids.Clear();
                result.FullyUpdatedStoryboardSbids.AddRange(_updatedStoryboardSbids);

                // TwoPass validity reads the shared status collections, last cleared before Pass
                // 1, rather than the update flag; the error text again prefers
                // _lastGenerationFailure.
                bool updatedAnyStoryboard =
                    _updatedStoryboardSbids.Count > 0 ||
                    _partialStoryboardSbids.Count > 0;
                result.IsValid =
                    !string.IsNullOrWhiteSpace(result.LessonJson) &&
                    updatedAnyStoryboard;
                result.ValidationErrors =
                    result.IsValid
                        ? string.Empty
                        : string.IsNullOrWhiteSpace(_lastGenerationFailure)
                            ? "The assistant finished without updating any storyboards. No generated content was applied."
                            : _lastGenerationFailure;

                if (!result.IsValid)
                {
                    Logger.LogText("Lesson generation rejected: " +
                        result.ValidationErrors);
                    throw new InvalidOperationException(result.ValidationErrors);
                }
                result.StoryboardWarnings.AddRange(CheckLessonStructure(_toolWorkingLesson));
                result.TotalModelCalls = _modelCallsThisRun;
                return result;
            }
            finally
            {
                // Clearing the delegate on success or exception keeps later calls from reporting
                // into this run's progress sinks.
                _reportCurrentRun = null;
            }
        }
        /// <summary>
        /// Pass 1 prompts the model to rewrite each existing storyboard of the loaded lesson
        /// through update_storyboard, runs the tool loop, and returns the working lesson's JSON
        /// rather than the reply text. The reply is only checked for the word DONE and traced. It
        /// leaves _previousResponseId, _toolWorkingLesson, _toolUpdatedAnyStoryboard and, when
        /// nothing was updated, _lastGenerationFailure for the caller to read.
        /// </summary>
        private async Task<string> GenerateLessonPass1Async(
            OpenAIResponseClient client,
            string chosenModelOrDeployment,
            string userInput,
            IEnumerable<UploadedAssistantFile> refFiles,
            ReasoningOption reasoningOption,
            Action<string, ReportTarget> report,
            CancellationToken token)
        {
            // Both the prompt and the working lesson come from StateData.Lesson, so it must be
            // loaded.
            if (StateData.Lesson == null)
                throw new InvalidOperationException("StateData.Lesson is not initialized.");
            if (client == null)
                throw new ArgumentNullException(nameof(client));

            // Guards direct callers; the workflow passes an already resolved name.
            if (string.IsNullOrWhiteSpace(chosenModelOrDeployment))
                chosenModelOrDeployment = _defaultModelOrDeployment;

            // The references are materialized once so they can be split into pictures and
            // documents without enumerating refFiles twice; a null sequence becomes an empty list.
            List<UploadedAssistantFile> refs = refFiles?.ToList() ?? new List<UploadedAssistantFile>();
            List<UploadedAssistantFile> images = QuickAttachments.Pictures(refs);
            List<UploadedAssistantFile> docs = QuickAttachments.Documents(refs);

            LogLessonSummary("Base lesson", StateData.Lesson.ToJsonString());

            // Initialize working lesson for tools.
            if (_lessonUpdateApplicationMode == LessonUpdateApplicationMode.InPlace)
            {
                // In-place mode lets tool updates land directly in StateData.Lesson.
                _toolWorkingLesson = StateData.Lesson;
            }
            else
            {
                // Clone-only mode: operate on a clone so we can replace StateData.Lesson once after tools succeed.
                _toolWorkingLesson = (Lesson)StateData.Lesson.Clone();
            }
            // Reset before the tool loop and read after it, so the flag reflects only what this
            // pass's tool handling set.
            _toolUpdatedAnyStoryboard = false;

            // The prompt runs in this order: base lesson JSON, structural rules, generation
            // references and common-property guidance, optional reference guidance and attachment
            // note, then the user instructions last.
            StringBuilder input = new StringBuilder();
            input.AppendLine("Write the lesson's content using the Base lesson JSON as the working document.");
            input.AppendLine();
            input.AppendLine("Base lesson JSON:");
            input.AppendLine("--- start Base lesson ---");
            // The prompt is serialized from StateData.Lesson, not from _toolWorkingLesson.
            input.AppendLine(LessonForAi.ToJson(StateData.Lesson));
            input.AppendLine("--- end Base lesson ---");
            input.AppendLine();
            input.AppendLine("Follow the Lesson and Storyboard Generation Guidelines in the thread.");
            input.AppendLine("Do NOT return the full lesson JSON.");
            input.AppendLine("Do NOT change the structure of the existing lesson.");
            input.AppendLine("Do NOT add, remove, reorder, or remap storyboards.");
            input.AppendLine("Write every storyboard in the Base lesson: call update_storyboard(storyboardJson) once for each.");
            input.AppendLine("Only update existing storyboards already present in the Base lesson.");
            input.AppendLine("Keep only each storyboard's sbid, storyboard type and title. Everything else in the Base lesson's storyboards (text, child elements, questions, media references, narration, sequencer actions) may be left over from another lesson: replace it with new content written from the user instructions.");
            input.AppendLine("Keep a title only when it names that storyboard's subject. Replace a placeholder or generic title, such as `New Storyboard`, `Untitled`, `{enter title here}`, `Storyboard 3`, `Copy of ...` or the bare name of the storyboard type, with a concise title describing that storyboard's specific content.");
            input.AppendLine("Destinations (menu options, decision responses and other location properties) must point to storyboards and containers in the Base lesson's map.");
            input.AppendLine("When you are finished, reply with ONLY the word DONE.");
            input.AppendLine();
            input.AppendLine(BuildGenerationReferences(LessonForAi.WithoutOrphans(StateData.Lesson))); // Adds the full storyboard listing and common layout info
            input.AppendLine("Common properties are available on every storyboard and should be considered during content generation.");
            input.AppendLine("Use the common layout info above to decide whether shared fields such as warnings, cautions, notes, narration, or other project-defined common properties should be populated.");
            input.AppendLine("Do not force common properties onto every storyboard, but do not ignore them when they would improve the lesson.");
            input.AppendLine();
            input.AppendLine("The layout of every storyboard type in the Base lesson, the common layout, and the question and canvas information the lesson needs are provided above.");
            input.AppendLine("Call get_storyboard_layout_info(sbType), get_common_layout_info(), get_question_specific_info() or get_canvas_layout_info() only if information you need is missing.");
            input.AppendLine();
            if (_references != null)
            {
                input.AppendLine(_references.Guidance(null));
            }
            // The attachment note is added only when it is non-empty, followed by a blank line.
            string quickNote = QuickAttachments.Note(refs);
            if (quickNote.Length > 0)
            {
                input.AppendLine(quickNote);
                input.AppendLine();
            }
            input.AppendLine("## User instructions:");
            input.AppendLine(userInput ?? string.Empty);

            List<ResponseItem> items = BuildUserInput(input.ToString(), images, docs);

            // The instructions differ depending on whether a reference session exists.
            string instructions = BuildInstructionsForThisRequest(_references != null);

            // Traces record lengths and SHA-256 hashes of the system prompt, instructions and user
            // prompt, so runs can be compared without storing text; only Verbose mode writes the
            // full user prompt.
            if (_trace != null && _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine(
                    $"[RUN] model={chosenModelOrDeployment} mode={_currentGenMode} " +
                    $"reasoning={reasoningOption} lesson={StateData.Lesson?.Identifier}");

                _trace.WriteLine(
                    $"[SYSTEM_PROMPT] len={_systemPrompt?.Length ?? 0} " +
                    $"sha256={AiTraceLogger.Sha256(_systemPrompt)}");

                _trace.WriteLine(
                    $"[INSTRUCTIONS] len={instructions?.Length ?? 0} " +
                    $"sha256={AiTraceLogger.Sha256(instructions)}");

                _trace.WriteLine(
                    $"[USER_PROMPT] len={input.Length} " +
                    $"sha256={AiTraceLogger.Sha256(input.ToString())}");

                if (_trace.Mode == AiTraceMode.Verbose)
                {
                    _trace.WriteLine("[USER_PROMPT_TEXT_BEGIN]");
                    _trace.WriteLine(input.ToString());
                    _trace.WriteLine("[USER_PROMPT_TEXT_END]");
                }
            }
            // Chains onto _previousResponseId when it is set, so the context of the earlier
            // exchange carries into this request.
            ResponseCreationOptions options = new ResponseCreationOptions
            {
                Instructions = instructions,
                PreviousResponseId = _previousResponseId
            };
            // A copy of the base tools, extended with reference tools when references exist, so
            // the shared _baseTools list is not modified; the same list goes to the tool loop so
            // later rounds offer the same tools.
            var requestTools = new List<ResponseTool>(_baseTools);
            if (_references != null)
            {
                requestTools.AddRange(_references.Tools);
            }
            foreach (ResponseTool tool in requestTools)
            {
                options.Tools.Add(tool);
            }

            AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModelOrDeployment, options);

            OpenAIResponse requestObj;
            try
            {
                requestObj =
                    await AiDiagnosticsLog.CreateResponseLoggedAsync(
                        client,
                        items,
                        options,
                        token,
                        nameof(GenerateLessonPass1Async));
            }
            catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
            {
                // When the service rejects the reasoning settings, the same request is sent once
                // more without ReasoningOptions; any other exception, or a second failure,
                // propagates to the caller.
                options.ReasoningOptions = null;
                requestObj =
                    await AiDiagnosticsLog.CreateResponseLoggedAsync(
                        client,
                        items,
                        options,
                        token,
                        nameof(GenerateLessonPass1Async));
            }

            // Counted once after whichever attempt succeeded, so a retried first call still counts
            // as one.
            _modelCallsThisRun++;
            // The tool loop gets up to 100 rounds with the same tools and instructions, and its
            // final response replaces the first one.
            requestObj = await RunToolLoopAsync(
                client, requestObj, chosenModelOrDeployment, reasoningOption,
                requestTools, instructions, token, maxToolRounds: 100);

            if (!_toolUpdatedAnyStoryboard &&
                _trace != null &&
                _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine("[PASS1_WARNING] No storyboard updates were applied.");
            }

            // Saved for chaining the next request; it becomes null when no response object came
            // back.
            _previousResponseId = requestObj?.Id;

            string outputText = ExtractAssistantText(requestObj) ?? string.Empty;
            string normalized = outputText.Trim();

            // A reply wrapped in quotes is unwrapped, so "\"DONE\"" becomes DONE. The length check
            // keeps a lone quote character, which both starts and ends with a quote, from reaching
            // Substring with a negative length.
            if (normalized.StartsWith("\"") &&
                normalized.EndsWith("\"") &&
                normalized.Length >= 2)
            {
                normalized =
                    normalized.Substring(1, normalized.Length - 2).Trim();
            }
            // Any reply other than DONE, compared case-insensitively, is only traced; it does not
            // fail the pass on its own.
            if (!string.Equals(
                    normalized,
                    "DONE",
                    StringComparison.OrdinalIgnoreCase) &&
                _trace != null &&
                _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine(
                    "[PASS1_FINAL_TEXT_UNEXPECTED] text=" + normalized);
            }
            // Failure text is set only when no storyboard was updated. A non-DONE reply becomes
            // the message, cut to 1000 characters plus "...", so a 1500-character reply keeps its
            // first 1000; otherwise a generic message is used.
            if (!_toolUpdatedAnyStoryboard)
            {
                if (!string.IsNullOrWhiteSpace(normalized) &&
                    !string.Equals(normalized, "DONE", StringComparison.OrdinalIgnoreCase))
                {
                    string preview = normalized.Length <= 1000
                        ? normalized
                        : normalized.Substring(0, 1000) + "...";
                    _lastGenerationFailure =
                        $"The assistant returned a message but did not update any storyboards:\n\n{preview}";
                }
                else
                {
                    _lastGenerationFailure =
                        "The assistant completed the request but did not update any storyboards. No generated content was applied. Try again after confirming that the project storyboard templates are available.";
                }
                // Line breaks are replaced with spaces so the reason stays on one trace line.
                _trace?.WriteLine("[PASS1_REJECTED] reason=" + _lastGenerationFailure.Replace("\r", " ").Replace("\n", " "));
            }

            // Return the final working lesson JSON.
            string refinedJson = _toolWorkingLesson?.ToJsonString(indent: true, format: false);
            // Falls back to StateData.Lesson's JSON, or to an empty string, when the working
            // lesson is null.
            if (refinedJson == null)
            {
                refinedJson = StateData.Lesson?.ToJsonString(indent: true, format: false) ?? string.Empty;
            }

            return refinedJson;
        }
        /// <summary>
        /// Asks the model for new storyboard objects only, as a JSON object holding a storyboards
        /// array, and returns them as parsed by ParseAddToLessonStoryboards. Insertion into the
        /// lesson and enhancement are left to the caller. Requires _toolWorkingLesson to be set
        /// beforehand, because the prompt and placement context are built from it.
        /// </summary>
        private async Task<List<Storyboard>> GenerateAddToLessonStoryboardsAsync(
            OpenAIResponseClient client,
            string chosenModelOrDeployment,
            string userInput,
            IEnumerable<UploadedAssistantFile> refFiles,
            LessonAssistant.AddToLessonRequest request,
            ReasoningOption reasoningOption,
            Action<string, ReportTarget> report,
            CancellationToken token)
        {
            if (client == null)
            {
                throw new ArgumentNullException(nameof(client));
            }

            if (_toolWorkingLesson == null)
            {
                throw new InvalidOperationException(
                    "Working lesson is not initialized.");
            }

            // The template and placement context are built before the prompt so both can be
            // embedded in it.
            string baseStoryboardTemplateJson =
                BuildBaseStoryboardTemplateJson();

            string placementContextJson =
                BuildAddToLessonPlacementContextJson(
                    _toolWorkingLesson,
                    request);

            // The prompt runs in this order: current lesson, placement, local placement context,
            // pattern guidance, creation rules, optional structure guidance, storyboard template,
            // available types, output shape, then the user request last.
            StringBuilder input = new StringBuilder();

            input.AppendLine(
                "Add new storyboard objects to the current lesson based on the user request.");
            input.AppendLine();

            input.AppendLine("CURRENT LESSON JSON:");
            input.AppendLine("--- start current lesson ---");
            input.AppendLine(LessonForAi.ToJson(_toolWorkingLesson));
            input.AppendLine("--- end current lesson ---");
            input.AppendLine();

            input.AppendLine("PLACEMENT:");
            input.AppendLine("- Scribe will insert the new storyboards into the lesson map after your response.");
            input.AppendLine("- Do not return maps or map changes.");
            input.AppendLine("- Do not return existing storyboards.");
            // A null request or placement is interpolated as an empty value, not the text "null".
            input.AppendLine($"- Placement mode: {request?.Placement}");

            // The anchor line is omitted when there is no anchor sbid.
            if (!string.IsNullOrWhiteSpace(request?.AnchorSbid))
            {
                input.AppendLine("- Anchor sbid: " + request.AnchorSbid);
            }

            input.AppendLine();
            input.AppendLine("LOCAL PLACEMENT CONTEXT:");
            input.AppendLine(placementContextJson);

            input.AppendLine();
            input.AppendLine("LOCAL PATTERN GUIDANCE:");
            input.AppendLine(
                "- Before choosing storyboard types for the new additions, inspect the local placement context.");
            input.AppendLine(
                "- Pay close attention to the existing child storyboard types/categories/titles in map order.");
            input.AppendLine(
                "- When adding as siblings, also consider the parent and nearby sibling storyboard types/categories/titles.");
            input.AppendLine(
                "- Choose new storyboard types that logically continue the existing local pattern and the user's request.");
            input.AppendLine(
                "- If the branch already has children, treat their storyboard types and categories as the strongest signal for what belongs next.");
            input.AppendLine(
                "- Introduce a different storyboard type only when the user's request or the local pattern calls for it.");

            input.AppendLine();
            input.AppendLine("STORYBOARD CREATION RULES:");
            input.AppendLine("- Return only new storyboard objects requested by the user.");
            input.AppendLine("- Use the storyboard template below.");
            input.AppendLine("- Use real project sbType values from AVAILABLE STORYBOARD TYPES.");
            input.AppendLine("- The `category` value must match the chosen sbType.");
            input.AppendLine("- Do not use the storyboard title to infer a storyboard's purpose.");
            input.AppendLine("- Give every new storyboard a concise, meaningful title specific to its content.");
            input.AppendLine("- Never return a placeholder title such as `New Storyboard`, `Untitled`, or `{enter title here}`.");
            input.AppendLine("- Scribe will replace every returned sbid with a fresh GUID, so temporary sbids are acceptable.");
            input.AppendLine("- Leave authored content concise; Pass 2 will enhance only the newly added storyboards.");
            input.AppendLine("- Do not modify controller properties outside the new storyboard objects.");

            input.AppendLine();

            if (_references != null)
            {
                input.AppendLine(_references.StructureGuidance());
            }

            input.AppendLine("STORYBOARD TEMPLATE:");
            input.AppendLine(baseStoryboardTemplateJson);

            input.AppendLine();
            input.AppendLine("AVAILABLE STORYBOARD TYPES:");
            input.AppendLine(BuildBaseStoryboardTypeCatalogForPrompt());

            input.AppendLine();
            // Bare JSON is requested because the reply text is passed through ExtractJsonBlock and
            // then parsed directly.
            input.AppendLine("OUTPUT FORMAT:");

            input.AppendLine("- Return ONLY valid JSON in this exact shape:");
            input.AppendLine("{");
            input.AppendLine("  \"storyboards\": [");
            input.AppendLine("    { \"sbid\": \"temporary-guid\", \"title\": \"Meaningful Storyboard Title\", \"identifier\": \"\", \"type\": \"project-sbType\", \"shortid\": 1, \"category\": \"presentation\", \"classification\": \"\", \"properties\": {}, \"children\": {} }");
            input.AppendLine("  ]");
            input.AppendLine("}");

            input.AppendLine("- No markdown.");
            input.AppendLine("- No explanation.");
            input.AppendLine("- No lesson wrapper.");
            input.AppendLine("- No maps.");

            input.AppendLine();
            input.AppendLine("USER REQUEST:");
            input.AppendLine(userInput ?? string.Empty);

            string instructions =
                BuildInstructionsForAddToLesson();

            // Only the prompt text is sent; the picture and document arguments are null.
            List<ResponseItem> items =
                BuildUserInput(
                    input.ToString(),
                    null,
                    null);

            // Distinct trace tags let this request be told apart from Pass 1 entries in the same
            // trace.
            if (_trace != null && _trace.Mode != AiTraceMode.Off)
            {
                _trace.WriteLine(
                    $"[RUN_ADD_TO_LESSON] model={chosenModelOrDeployment} reasoning={reasoningOption}");

                _trace.WriteLine(
                    $"[INSTRUCTIONS_ADD_TO_LESSON] len={instructions?.Length ?? 0} sha256={AiTraceLogger.Sha256(instructions)}");

                _trace.WriteLine(
                    $"[USER_PROMPT_ADD_TO_LESSON] len={input.Length} sha256={AiTraceLogger.Sha256(input.ToString())}");

                if (_trace.Mode == AiTraceMode.Verbose)
                {
                    _trace.WriteLine("[USER_PROMPT_ADD_TO_LESSON_TEXT_BEGIN]");
                    _trace.WriteLine(input.ToString());
                    _trace.WriteLine("[USER_PROMPT_ADD_TO_LESSON_TEXT_END]");
                }
            }

            // A narrower tool set than Pass 1: the first four base tools in list order, the
            // simulation authoring tool, and the reference search tool when references exist.
            // Reordering _baseTools changes which tools this request gets.
            var requestTools = new List<ResponseTool>(_baseTools.Take(4));
            requestTools.Add(SimulationAuthoringReference.CreateTool());
            if (_references != null) requestTools.Add(_references.SearchTool);

            // Because the Add to Lesson branch clears _previousResponseId before calling this
            // method, the request starts without a previous response.
            ResponseCreationOptions options = new ResponseCreationOptions
            {
                Instructions = instructions,
                PreviousResponseId = _previousResponseId
            };

            foreach (ResponseTool tool in requestTools)
            {
                options.Tools.Add(tool);
            }

            AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModelOrDeployment, options);

            OpenAIResponse requestObj;
            try
            {
                requestObj =
                    await AiDiagnosticsLog.CreateResponseLoggedAsync(
                        client,
                        items,
                        options,
                        token,
                        nameof(GenerateAddToLessonStoryboardsAsync));
            }
            catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
            {
                // The same single retry without reasoning options that Pass 1 uses.
                options.ReasoningOptions = null;
                requestObj =
                    await AiDiagnosticsLog.CreateResponseLoggedAsync(
                        client,
                        items,
                        options,
                        token,
                        nameof(GenerateAddToLessonStoryboardsAsync));
            }

            _modelCallsThisRun++;

            requestObj = await RunToolLoopAsync(
                client,
                requestObj,
                chosenModelOrDeployment,
                reasoningOption,
                requestTools,
                instructions,
                token,
                maxToolRounds: 100);

            // Stored so a later request can chain onto this response.
            _previousResponseId = requestObj?.Id;

            string outputText =
                ExtractAssistantText(requestObj) ?? string.Empty;

            // The JSON block is extracted first, then markers shaped like 【n†…】 or 【n:m†…】 are
            // removed so they cannot break parsing; for example "x【4:2†a】" becomes "x".
            outputText = ExtractJsonBlock(outputText);
            if (!string.IsNullOrEmpty(outputText))
            {
                outputText = Regex.Replace(outputText, @"【\d+(?::\d+)?†[^】]+】", string.Empty);
            }

            // The cleaned text is passed on even when it is empty or null.
            return ParseAddToLessonStoryboards(outputText);
        }
    }
}
