/*
 * Runs the Lesson Assistant's requests to a model through the OpenAI Responses API, in two flows:
 * generating a base lesson structure and a general modify/correct workflow. The constructor caches
 * a responses client for the default model and builds the tool set.
 * InitializeLessonsAssistantAsync must run first, because it stores the layout summaries and
 * builds the system prompt that later requests depend on. Each public generation entry point wraps
 * its core method in a diagnostics run, then recomputes the orphaned storyboard ids to ignore.
 * Requests chain through _previousResponseId, and per-run counters and sets are reset at the start
 * of each user-initiated run.
 */
using Impression.Persistence;
using Newtonsoft.Json;
using Newtonsoft.Json.Schema;
using OpenAI.Images;
using OpenAI.Responses;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;

namespace ImpressionScribe.AI.OpenAI
{

	/// <summary>
	/// Responses API service for lesson generation.
	/// Client-side only: no server-side persistence, no stored=true.
	/// Supports chaining via previous_response_id + continuity fallback via local transcript.
	/// Supports:
	/// - Generate/modify a lesson JSON (final assistant message only)
	/// - Use tools (function calls) where the app provides tool outputs manually
	/// - Same-model chaining (recommended)
	/// - Model-swap continuity via local transcript (paste last assistant output into new prompt)
	/// </summary>
	public sealed partial class LessonResponsesService
	{
		/// <summary>
		/// Raised to tell listeners that storyboards were changed. Subscribers attach here; no code
		/// in this section raises it.
		/// </summary>
		public event StoryboardUpdatedEventHandler StoryboardUpdated;
    // Bundle rebuild metadata
    private const string BuiltInContainerSbType = "container";
    private const string BuiltInContainerCategory = "container";

		#region variables

		/// <summary>
		/// Maps strings to small integer aliases without regard to case. Together with
		/// _toolAliasNext, which hands out the next number starting at 1, it forms a simple alias
		/// counter kept on the service instance.
		/// </summary>
		private readonly Dictionary<string, int> _toolAlias = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
		private int _toolAliasNext = 1;
		private LessonUpdateApplicationMode _lessonUpdateApplicationMode;

    /// <summary>
    /// Optional reporting callback for the current run, taking a message and where it should be
    /// shown.
    /// </summary>
    private Action<string, ReportTarget> _reportCurrentRun;
		private string _systemPrompt = string.Empty;
		/// <summary>
		/// Holds text describing the last generation failure. It starts empty rather than null so
		/// callers can read it without a null check.
		/// </summary>
		private string _lastGenerationFailure = string.Empty;
		private AiTraceLogger _trace;
		/// <summary>
		/// Raw schema text, kept next to the parsed JSchema fields below. Both are set together by
		/// SetLessonJsonSchema and SetStoryboardJsonSchema.
		/// </summary>
		private string _lessonSchemaJson = string.Empty;
		private string _storyboardSchemaJson = string.Empty;
		private string _runId;
		/// <summary>
		/// Generation mode of the run in progress, stored on the instance so tool handlers outside
		/// the entry methods can read it.
		/// </summary>
		private LessonAssistant.LessonGenerationMode _currentGenMode;
		/// <summary>
		/// Set from InitializeLessonsAssistantAsync. It stays null until that call succeeds, so any
		/// tool that reads layout info depends on initialization having happened.
		/// </summary>
		private List<LayoutSummary> _layoutSummaries;
		private CommonLayoutSummary _commonLayoutSummary;

		/// <summary>
		/// Warnings collected while storyboard updates are applied. The list is read-only as a
		/// field but mutable, so it is cleared and refilled rather than replaced.
		/// </summary>
		private readonly List<string> _storyboardUpdateWarnings = new List<string>();
		/// <summary>
		/// Counts model requests in one user-initiated run. The base-lesson core resets it to 0,
		/// GenerateBaseLessonAsync adds one per initial request, and the total is copied into
		/// LessonServiceResult.TotalModelCalls.
		/// </summary>
		private int _modelCallsThisRun = 0;

		// Schemas
		private JSchema _lessonSchema;
		/// <summary>
		/// Parsed schemas used for validation. Each stays null until its matching Set*JsonSchema
		/// method receives non-blank text.
		/// </summary>
		private JSchema _storyboardSchema;

		/// <summary>
		/// Lesson that tool calls modify during a run. The flag below records whether any tool call
		/// has updated a storyboard in that lesson.
		/// </summary>
		private Lesson _toolWorkingLesson = null;
		private bool _toolUpdatedAnyStoryboard = false;
   

		// Existing storyboard sbids the assistant acknowledged and opted out of receiving
		// (a storyboard can never legitimately have an empty sbid). Resolved once per run
		// and excluded from the lesson map and from targeted get/update tools.
		private HashSet<string> _ignoredSbids = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

		/// <summary>
		/// Records, case-insensitively, the sbids of storyboards updated in the current run, so
		/// duplicate ids that differ only in letter case count once.
		/// </summary>
		private readonly HashSet<string> _updatedStoryboardSbids =
				new HashSet<string>(StringComparer.OrdinalIgnoreCase);

		// Tracks whether the storyboard JSON example has been sent for each sbType in the current run.
		// Cleared on each new Send so that subsequent runs re-send examples regardless of what earlier
		// runs included (all backends: Foundry/PreviousResponseId, OpenAI-cloud, and Ollama all
		// accumulate session context, so we cannot assume earlier runs saw the examples).
		private readonly HashSet<string> _examplesSentForTypes =
				new HashSet<string>(StringComparer.OrdinalIgnoreCase);

		// True once the structure skeleton example (empty base-lesson template) has been sent
		// in the current run. Reset with _examplesSentForTypes on each new Send.
		private bool _structureExampleSent = false;

		// Storyboards that failed schema validation after the automatic retry.
		// Mirrors the array returned by apply_storyboard_updates so the result is surfaced to the user.
		private readonly HashSet<string> _failedStoryboardSbids =
				new HashSet<string>(StringComparer.OrdinalIgnoreCase);

		// Storyboards that were applied with warnings (e.g. ignored properties not in the layout).
		// Distinct from _failedStoryboardSbids (which are also surfaced through StoryboardApplyFailed).
		private readonly HashSet<string> _partialStoryboardSbids =
				new HashSet<string>(StringComparer.OrdinalIgnoreCase);

		// Track schema retry attempts per sbid (max 1 retry before surfacing as failed)
		private readonly Dictionary<string, int> _storyboardSchemaAttempts =
				new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

		// Stash the parsed JSON for each pending storyboard so we can include it in the retry message.
		private readonly Dictionary<string, string> _pendingInvalidStoryboardJson =
				new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		// Track malformed-JSON retries per sbid. The fixing call sends new messages that would
		// grow the continuation chain indefinitely without a cap — e.g. a repair response with a
		// bad '+' (string concat instead of number concat) would otherwise loop forever.
		private readonly Dictionary<string, int> _storyboardParseAttempts =
				new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);

		// Stash the raw malformed JSON so the retry message includes it.
		private readonly Dictionary<string, string> _pendingMalformedStoryboardJson =
				new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

		// Store previous response ID for chaining
		private string _previousResponseId;
		private string _continuityKey;

		// Store the session to create clients on demand
		private readonly IAiSession _session;

		// Pending images from image generation tool — keyed by images list.
		// Cleared at the start of each send; consumed after the main model response.
		private readonly List<CanvasBackgroundResult> _pendingCanvasImages = new List<CanvasBackgroundResult>();

		// Model/client reuse
		private string _defaultModelOrDeployment;
		/// <summary>
		/// Client cache keyed by model or deployment name, ignoring case. The constructor seeds it
		/// with the default key so the default client is always present, and
		/// GetResponsesClientCached reads it when a run picks its model.
		/// </summary>
		private readonly Dictionary<string, OpenAIResponseClient> _responsesByKey =
				new Dictionary<string, OpenAIResponseClient>(StringComparer.OrdinalIgnoreCase);

		// Tools
		private readonly List<ResponseTool> _baseTools;
		/// <summary>
		/// Reference session for the current base-lesson run, replaced on each run by
		/// StartReferencesAsync. When it is null, GenerateBaseLessonAsync leaves out both the
		/// search tool and the structure guidance.
		/// </summary>
		private ReferenceToolSession _references;
		/// <summary>
		/// Created once in the constructor and kept for the service's lifetime. The audio tools
		/// come from the same BuildTools call that produces _baseTools.
		/// </summary>
		private readonly ResponseTool _audioSequencerResponseTool;
		private readonly AudioSequencerGenerationTool _audioSequencerTool;
		private readonly CanvasBackgroundTool _canvasBackgroundTool;


		#endregion

		/// <summary>
		/// A null session throws right away. A blank or whitespace model name falls back to the
		/// session's default, and any other name is trimmed; for example, " gpt-x " becomes
		/// "gpt-x".
		/// </summary>
		public LessonResponsesService(IAiSession session, string modelOrDeployment = null)
		{
				this._session = session ?? throw new ArgumentNullException(nameof(session));

				this._defaultModelOrDeployment = string.IsNullOrWhiteSpace(modelOrDeployment)
						? this._session.DefaultModelOrDeployment
						: modelOrDeployment.Trim();

				// Ensure client cache contains the default key
				_responsesByKey[_defaultModelOrDeployment] = _session.GetResponsesClient(_defaultModelOrDeployment);

				// Both tool objects receive the same session, so they use the same connection
				// settings as the service.
				this._audioSequencerTool = new AudioSequencerGenerationTool(_session);
				this._canvasBackgroundTool = new CanvasBackgroundTool(_session);

				(var tools, var audioTool) = BuildTools();
				this._baseTools = tools;
				this._audioSequencerResponseTool = audioTool;

				// Writes the trace in Verbose mode to ai_trace.log in the application's log
				// folder. In Verbose mode GenerateBaseLessonAsync dumps full prompt text as well
				// as the hashes.
				_trace = new AiTraceLogger(
						path: Path.Combine(Logger.GetLogFolder(), "ai_trace.log"),
						mode: AiTraceMode.Verbose);

		}

		/// <summary>
		/// Ends the current conversation/continuity context so the next send starts a brand-new
		/// "conversation" with the model.
		/// </summary>
		public void ResetThread()
		{
				// Passes a reason label so that the reset can be told apart from other continuity
				// resets.
				ResetContinuity("user_reset");
		}


		#region Generation Methods

		public void SetStoryboardJsonSchema(string schemaJson)
		{
				// Blank or whitespace input is ignored, so an earlier schema stays in effect
				// instead of being cleared.
				if (string.IsNullOrWhiteSpace(schemaJson)) return;

				_storyboardSchemaJson = schemaJson;
				_storyboardSchema = JSchema.Parse(schemaJson);
		}

		public void SetLessonJsonSchema(string schemaJson)
		{
				// Same guard as the storyboard schema: blank input leaves the current lesson
				// schema and its text unchanged.
				if (string.IsNullOrWhiteSpace(schemaJson)) return;

				_lessonSchemaJson = schemaJson;
				_lessonSchema = JSchema.Parse(schemaJson);
		}


		#region SYSTEM PROMPT

		/// <summary>
		/// All work here is synchronous and the method returns a completed task. Arguments are
		/// checked in order, so the first null or empty input decides which exception the caller
		/// sees.
		/// </summary>
		public Task InitializeLessonsAssistantAsync(
				List<LayoutSummary> storyboardLayouts,
				CommonLayoutSummary commonLayout,
				string storyboardGuidelines,
				string lessonGuidlines,
				CancellationToken token)
		{
				if (storyboardLayouts == null)
						throw new ArgumentNullException(nameof(storyboardLayouts));
				// An empty list is rejected by throwing before any field is assigned, so layouts
				// stored by an earlier successful call stay in place.
				if (storyboardLayouts.Count == 0)
				{
						// Nothing to do: the assistant cannot generate a lesson against zero
						// layouts. Log it and reject the initialization — the caller keeps
						// whatever layouts it already had rather than being overwritten with
						// an empty list.
						Logger.LogText("Lesson Assistant initialization rejected: no storyboard layouts were available.");
						// The message is written for the end user, because it tells them to wait
						// for loading and reopen the assistant.
						throw new InvalidOperationException(
								"The Lesson Assistant cannot generate content because this project's " +
								"storyboard templates are not available yet. Wait for the project to " +
								"finish loading, then reopen the Lesson Assistant and try again.");
				}
				if (commonLayout == null)
						throw new ArgumentNullException(nameof(commonLayout));
				if (storyboardGuidelines == null)
						throw new ArgumentNullException(nameof(storyboardGuidelines));
				if (lessonGuidlines == null)
						throw new ArgumentNullException(nameof(lessonGuidlines));

				// Store the available layouts (summaries) for tool access
				_layoutSummaries = storyboardLayouts;

				// Store the common layout (required for tool access)
				_commonLayoutSummary = commonLayout;

				Logger.LogText($"Lesson Assistant initialized with {storyboardLayouts.Count} storyboard layout(s). Common layout is available.");

				// Create system prompt
				_systemPrompt = $@"
You are an instructional content assistant integrated into an e-learning authoring tool.
Your job is to generate or modify a valid Lesson JSON document for the Impression learning system based on the user's input.

📘 Lesson Generation Guidelines:
{lessonGuidlines}
END Lesson Generation Guidelines

📘 Storyboard Generation Guidelines:
{storyboardGuidelines}
END Storyboard Generation Guidelines

📌 Requirements:
- Interpret user input to create accurate lesson structures.
- Follow schema and property usage precisely.

🛑 Output Rules:
- When modifying an existing lesson, do NOT return the full lesson JSON.
- Use tool calls to submit storyboard updates.
- No markdown or commentary outside required tool usage and final completion text.

## 🆔 ID Generation Rules
- All `lessonid`, `sbid`, and `id` values MUST be valid, random GUIDs.
- Use the format `xxxxxxxx-xxxx-xxxx-xxxx-xxxxxxxxxxxx` (hex digits).
- NEVER use repeated or fake-looking values like `11111111-1111-1111-1111-111111111111`.
- Each ID must be unique across the entire document.
- This includes `id` values on all child elements.

📚 Storyboard and Maps Structure
- Every storyboard MUST have a matching map item somewhere inside maps.
- The maps section defines the entire structure and parent-child hierarchy of the lesson.
- Do NOT assume structure based on the order or nesting of storyboards.
";
				// Appended after the template so the simulation rule follows the general
				// guidelines. HouseStyle.Section is added last of all.
				_systemPrompt += System.Environment.NewLine +
						"When a storyboard type equals simulation or contains simulation (case-insensitive), you MUST call get_simulation_authoring_guidelines before creating or changing its content. Also call it before authoring simulation Rules or InitialSequence. This tool teaches the language and architecture, not a particular model. Retrieve the user's selected simulation model resource using the available reference/keyword/file-search tools. Use its simulationId, systems, exact property labels, types, access roles, behavior, constraints, and assets. Do not infer a model contract from layout metadata or invent missing properties. Ask for missing model context before writing executable simulation code. For a system-specific task retrieve the relevant system plus dependencies and shared constraints.";


				_systemPrompt += HouseStyle.Section();

				return Task.CompletedTask;
		}

		#endregion




		/// <summary>
		/// Public entry point for the base lesson. The diagnostics run records an outcome on
		/// success, cancellation or failure, and both catch blocks rethrow with `throw;` so the
		/// caller sees the original exception and stack.
		/// </summary>
		public async Task<LessonServiceResult> GenerateBaseLessonWithValidationAsync(
				string userInput,
				IEnumerable<UploadedAssistantFile> refFiles,
				string model,
				ReasoningOption reasoningOption,
				string invalidResponseHintFromAssistant,
				int maxRepairAttempts,
				IProgress<string> progress,
				CancellationToken token)
		{
				var diagnostics = AiDiagnosticsLog.BeginRun("Lessons", "[base lesson] " + userInput, model, reasoningOption?.ToString());
				try
				{
						// Storyboards orphaned in the current lesson are computed before the core
						// runs, so every tool call in this run sees the same set to ignore.
						_ignoredSbids = LessonForAi.OrphanedStoryboardIds(StateData.Lesson);
						try
						{
								var result = await GenerateBaseLessonWithValidationCoreAsync(
										userInput, refFiles, model, reasoningOption,
										invalidResponseHintFromAssistant, maxRepairAttempts, progress, token);
								diagnostics.SetOutcome(DescribeOutcome(result));
								return result;
						}
						catch (OperationCanceledException)
						{
								diagnostics.SetOutcome("canceled");
								throw;
						}
						catch (Exception ex)
						{
								diagnostics.SetOutcome("failed: " + ex.Message);
								throw;
						}
				}
				finally
				{
						// Runs in finally so the diagnostics run is closed even when the core
						// throws or is canceled.
						diagnostics?.Dispose();
				}
		}

		/// <summary>
		/// Turns a result into a short outcome label. For example, a valid result with
		/// RepairAttemptsUsed = 2 gives "ok after 2 repair(s)", a valid result with 0 gives "ok",
		/// and an invalid one gives "invalid: " followed by the shortened errors.
		/// </summary>
		private static string DescribeOutcome(LessonServiceResult result)
		{
				if (result == null) return "no result";
				if (result.IsValid) return result.RepairAttemptsUsed > 0
						? $"ok after {result.RepairAttemptsUsed} repair(s)"
						: "ok";
				return "invalid: " + AiDiagnosticsLog.Truncate(result.ValidationErrors);
		}

		private async Task<LessonServiceResult> GenerateBaseLessonWithValidationCoreAsync(
				string userInput,
				IEnumerable<UploadedAssistantFile> refFiles,
				string model,
				ReasoningOption reasoningOption,
				string invalidResponseHintFromAssistant,
				int maxRepairAttempts,
				IProgress<string> progress,
				CancellationToken token)
		{
				// Adapts progress to the two-argument report signature. The target is ignored, so
				// every message goes to the same progress sink, and a null progress makes
				// reporting do nothing.
				var report = new Action<string, ReportTarget>((m, t) => progress?.Report(m));
				_modelCallsThisRun = 0;  // reset per user-initiated run
				BeginRunDiagnostics();   // reset verbose trace per user-initiated run

				// Negative counts are clamped; for example, -3 becomes 0, which skips the repair
				// branch entirely.
				if (maxRepairAttempts < 0)
						maxRepairAttempts = 0;

				var result = new LessonServiceResult();
				string chosenModel = string.IsNullOrWhiteSpace(model)
						? _defaultModelOrDeployment
						: model.Trim();

				// Continuity/reference scope = model + reference resources, so continuity keys
				// stay per model and attached storyboard IDs reset for a different Base lesson.
				BeginContinuityScope(chosenModel);
				var client = GetResponsesClientCached(chosenModel);

				// Gives the run an id if it has none yet, before any request is sent.
				EnsureRunId();

				// Start reference sessions (keyword first, semantic when available).
				_references = await StartReferencesAsync(userInput, true, token);
				// The reference report is attached to the result even when validation later fails,
				// so the caller can show which references were used.
				result.References = _references?.Report;

				report("Generating base lesson structure...", ReportTarget.LogAndBusy);

				var base_storyboard_json = await GenerateBaseLessonAsync(
						client, chosenModel, userInput, reasoningOption, progress, token);

				// Normalized before validation so that JSON which can be repaired mechanically
				// does not count as a validation failure or use up a model repair attempt.
				base_storyboard_json = NormalizeJsonIfRepairable(base_storyboard_json);

				// Passed by ref, so validation can rewrite the JSON text as well as report errors.
				bool isValid = TryValidateLessonJson(ref base_storyboard_json, out var validationErrors);

				if (!isValid)
				{
						// A first-pass failure is logged with its artifacts whether or not a
						// repair follows, so the original bad output is kept for diagnosis.
						LogFailureWithArtifacts("BASE_LESSON_VALIDATE", validationErrors, base_storyboard_json);
				}

				// Repair runs only when validation failed and at least one attempt is allowed.
				// After repair, the JSON, validity and errors all come from the repair outcome.
				if (!isValid && maxRepairAttempts > 0)
				{
						report("Base lesson is invalid. Attempting repair...", ReportTarget.LogAndBusy);

						var repairOutcome = await RepairLessonUntilValidAsync(
								client,
								base_storyboard_json,
								validationErrors,
								invalidResponseHintFromAssistant,
								chosenModel,
								reasoningOption,
								maxRepairAttempts,
								report,
								token);

						base_storyboard_json = repairOutcome.LessonJson;
						isValid = repairOutcome.IsValid;
						validationErrors = repairOutcome.Errors;
						// Added with += rather than assigned, so the count accumulates on the
						// result.
						result.RepairAttemptsUsed += repairOutcome.AttemptsUsed;
				}

				// A null lesson becomes an empty string. Errors are cleared when the result is
				// valid, so callers never see stale messages next to IsValid = true.
				result.LessonJson = base_storyboard_json ?? string.Empty;
				result.IsValid = isValid;
				result.ValidationErrors = isValid ? string.Empty : (validationErrors ?? string.Empty);
				result.TotalModelCalls = _modelCallsThisRun;
				return result;
		}

		/// <summary>
		/// Builds one large prompt from the current lesson, a storyboard template and the type
		/// catalog, sends it chained to the previous response, runs tool calls to completion, and
		/// returns only the JSON block from the final text, or null or empty when none is found.
		/// </summary>
		private async Task<string> GenerateBaseLessonAsync(
				OpenAIResponseClient client,
				string chosenModelOrDeployment,
				string userInput,
				ReasoningOption reasoningOption,
				IProgress<string> progress,
				CancellationToken token)
		{
				if (client == null) throw new ArgumentNullException(nameof(client));
				// A blank model name falls back to the default, but only for tracing and reasoning
				// settings; the client passed in decides where the request goes.
				if (string.IsNullOrWhiteSpace(chosenModelOrDeployment))
						chosenModelOrDeployment = _defaultModelOrDeployment;

				string base_storyboard_template = BuildBaseStoryboardTemplateJson();

				var sb = new StringBuilder();

				sb.AppendLine("Generate a base lesson JSON document by expanding the existing Base lesson JSON below.");
				sb.AppendLine();
				sb.AppendLine("IMPORTANT:");
				sb.AppendLine("- Use the existing Base lesson JSON as the starting point.");
				sb.AppendLine("- Preserve existing lesson-level fields unless the user explicitly requests changes.");
				sb.AppendLine("- This includes lessonid, identifier, documentid, classification, and existing lesson-level properties.");
				sb.AppendLine("- Add the maps structure and empty storyboard entries needed to create a valid base lesson.");
				sb.AppendLine("- Do NOT fully author storyboard content yet.");
				sb.AppendLine();
				sb.AppendLine("Base lesson JSON:");
				sb.AppendLine("--- start Base lesson ---");
				// The lesson currently open in the editor is serialized into the prompt as the
				// starting point the model has to expand.
				sb.AppendLine(LessonForAi.ToJson(StateData.Lesson));
				sb.AppendLine("--- end Base lesson ---");
				sb.AppendLine();

				sb.AppendLine("IMPORTANT GOAL:");
				sb.AppendLine("This request is ONLY to generate the base lesson structure.");
				sb.AppendLine("Do NOT fully author storyboard content yet.");
				sb.AppendLine("The lesson must contain the full maps structure and a matching empty storyboard object for every map item.");
				sb.AppendLine();

				sb.AppendLine("MAP HIERARCHY RULES:");
				sb.AppendLine("- The maps section is the authoritative structure of the lesson.");
				sb.AppendLine("- The map hierarchy defines lesson flow, parent-child grouping, module structure, menu organization, container membership, and assessment grouping.");
				sb.AppendLine("- Storyboards are not assumed to be hierarchical based on their order in the storyboards array.");
				sb.AppendLine("- If one storyboard is conceptually inside another module, menu, container, or assessment group, that relationship must be expressed in the maps hierarchy.");
				sb.AppendLine("- The childStoryboards field in the storyboard type list says whether a type has child storyboards in the map:");
				sb.AppendLine("  - `required`: it MUST appear in the map with a non-empty children array.");
				sb.AppendLine("  - `optional`: it may have children.");
				sb.AppendLine("  - `none`: it is a leaf and MUST NOT have children.");
				sb.AppendLine("  When the field lists types, every direct child's sbType or category must be one of them.");
				sb.AppendLine("- The built-in sbType `container` is the general-purpose branch: a group of storyboards that form one path. It is not a content page, and a single activity is never a container.");
				sb.AppendLine("- Every menu option points to a built-in `container` holding that option's storyboards, even when the option is a single storyboard. After a storyboard completes, navigation goes to its next sibling, so a menu option pointing straight at a storyboard would carry the learner on into the next option's branch; the container ends the branch and returns the learner to the menu.");
				sb.AppendLine("- All child storyboards inside that container are part of the branch. The menu option is complete only after the storyboards in that container branch are complete.");
				sb.AppendLine("- Runtime navigation after a storyboard completes is: 1) next sibling that is not a container, then 2) first non-container ancestor.");
				sb.AppendLine("- Next never enters a container. The only way into a container is a destination that points at it: a menu option, a decision response, or another location property. Every container you create must be the target of such a destination; a container nothing points to can never be reached.");
				sb.AppendLine("- Do not create a flat map when the lesson has several topics that can be studied in any order: put them under a storyboard type whose category is `menu`, one container per topic. Content every topic depends on comes before the menu; a wrap-up comes after it.");
				sb.AppendLine("- Map hierarchy example: { sbid: 'menu-1', children: [ { sbid: 'container-topic-1', children: [ content-1, content-2, question-1 ] }, { sbid: 'container-topic-2', children: [ ... ] } ] }");
				sb.AppendLine("- In other words: the map hierarchy is what tells the runtime how the lesson is organized.");
				sb.AppendLine("- Menu branch example:");
				sb.AppendLine("  Menu: 'Choose a poultry topic'");
				sb.AppendLine("    Container: 'Safe Handling'");
				sb.AppendLine("      Storyboard: 'Wash Hands'");
				sb.AppendLine("      Storyboard: 'Avoid Cross-Contamination'");
				sb.AppendLine("      Storyboard: 'Storage Temperature'");
				sb.AppendLine("- Equivalent map JSON shape. Use real random GUIDs in actual output, not these placeholder labels:");
				sb.AppendLine("- Equivalent map JSON shape. Use real random GUIDs in actual output, not these example values:");
				sb.AppendLine("  {");
				sb.AppendLine("    \"children\": [");
				sb.AppendLine("      {");
				sb.AppendLine("        \"children\": [");
				sb.AppendLine("          {");
				sb.AppendLine("            \"sbid\": \"<child storyboard GUID>\"");
				sb.AppendLine("          },");
				sb.AppendLine("          {");
				sb.AppendLine("            \"sbid\": \"<child storyboard GUID>\"");
				sb.AppendLine("          },");
				sb.AppendLine("          {");
				sb.AppendLine("            \"sbid\": \"<child storyboard GUID>\"");
				sb.AppendLine("          }");
				sb.AppendLine("        ],");
				sb.AppendLine("        \"sbid\": \"<container storyboard GUID>\"");
				sb.AppendLine("      }");
				sb.AppendLine("    ],");
				sb.AppendLine("    \"sbid\": \"<menu storyboard GUID>\"");
				sb.AppendLine("  }");
				sb.AppendLine("- In that example, the menu option should navigate to the 'Safe Handling' container, not directly to 'Wash Hands'.");
				sb.AppendLine("- When 'Storage Temperature' is completed, the lesson is at the end of the Safe Handling branch, so navigation returns to the menu or nearest appropriate non-container ancestor according to runtime navigation rules.");
				sb.AppendLine();

				sb.AppendLine("STORYBOARD CREATION RULES:");
				sb.AppendLine("- Every map item must have a matching storyboard object.");
				sb.AppendLine("- Every storyboard object must use the storyboard template below.");
				sb.AppendLine("- Only replace the placeholder values for:");
				sb.AppendLine("  - sbid");
				sb.AppendLine("  - title");
				sb.AppendLine("  - category");
				sb.AppendLine("  - identifier");
				sb.AppendLine("  - shortid");
				sb.AppendLine("  - type");
				sb.AppendLine("- Give every storyboard a concise, meaningful, learner-facing title that describes its specific purpose or content.");
				sb.AppendLine("- Titles must not be placeholders such as `New Storyboard`, `Untitled`, or `{enter title here}`.");
				sb.AppendLine("- `shortid` MUST be a JSON number, not a string.");
				sb.AppendLine("- `shortid` is the numeric order of the storyboard in the storyboards array.");
				sb.AppendLine("- Assign `shortid` sequentially starting at 1 in the same order the storyboard objects appear: 1, 2, 3, ...");
				sb.AppendLine("- Leave the rest of the template structure intact.");
				sb.AppendLine("- Do not invent authored lesson content yet.");
				sb.AppendLine("- The result should be a structurally valid lesson that can be populated later.");
				sb.AppendLine();

				sb.AppendLine("STORYBOARD TEMPLATE:");
				sb.AppendLine(base_storyboard_template);
				sb.AppendLine();

				sb.AppendLine("REFERENCE DATA:");
				sb.AppendLine("- Use the available storyboard type list below as the authority for sbType, category, and storyboard purpose.");
				sb.AppendLine("- Use the childStoryboards field in that list to decide which storyboard types have child storyboards in the map, and which types those children may be.");
				sb.AppendLine("- Call get_storyboard_layout_info(sbType) only if the storyboard type list does not provide enough information to choose between similar sbTypes.");
				sb.AppendLine();

				sb.AppendLine("AVAILABLE STORYBOARD TYPES:");
				// The catalog lists sbTypes, categories and childStoryboards values that the rules
				// above refer to, so it must come after them in the same prompt.
				sb.AppendLine(BuildBaseStoryboardTypeCatalogForPrompt());
				sb.AppendLine();

				sb.AppendLine("STORYBOARD TYPE VS CATEGORY RULES:");
				sb.AppendLine("- `type` MUST be one of the sbType values listed above.");
				sb.AppendLine("- `category` MUST be the category associated with that sbType.");
				sb.AppendLine("- `category` is only a classification. It is not the storyboard type to create.");
				sb.AppendLine("- `category: container` does not mean `type: container`; use the listed project sbType.");
				sb.AppendLine("- Use `type: container` only for the built-in general-purpose container storyboard.");
				sb.AppendLine("- If a project-defined storyboard type has category `container`, choose that sbType only when its description matches the intended purpose.");
				sb.AppendLine("- Never put a category value such as presentation, question, interaction, layout, menu, simulation, container, or other in the `type` field unless that exact value is listed as an sbType.");
				sb.AppendLine("- Choose the sbType by reading its description and matching it to the instructional purpose of the storyboard.");
				sb.AppendLine();

				sb.AppendLine("OUTPUT RULES:");
				sb.AppendLine("- Return ONLY valid Lesson JSON.");
				sb.AppendLine("- No markdown.");
				sb.AppendLine("- No explanations.");
				sb.AppendLine("- No comments.");
				sb.AppendLine("- The lesson must include maps and storyboards.");
				sb.AppendLine("- Every storyboard in storyboards must correspond to a map item.");
				sb.AppendLine("- Every map item must correspond to a storyboard in storyboards.");
				sb.AppendLine();

				sb.AppendLine("PRESERVATION RULES:");
				sb.AppendLine("- Use the existing Base lesson JSON as the starting point.");
				sb.AppendLine("- Preserve existing lesson-level fields unless the user explicitly requests changes.");
				sb.AppendLine("- This includes lessonid, identifier, documentid, classification, and lesson-level properties.");
				sb.AppendLine("- Add maps and storyboard entries needed to form the base lesson structure.");
				sb.AppendLine();

				// Structure guidance is added only when a reference session exists, and it comes
				// before the user instructions, which are always last.
				if (_references != null)
						sb.AppendLine(_references.StructureGuidance());

				sb.AppendLine("## User instructions:");
				// Null user input becomes an empty string, so the prompt still ends with the
				// heading.
				sb.AppendLine(userInput ?? string.Empty);

				var input = BuildUserInput(sb.ToString(), null);

				string instructions = BuildInstructionsForBaseLesson();

				// The hashes and lengths are written in any mode other than Off, so runs can be
				// compared without storing prompts. The full prompt text is written only in
				// Verbose mode.
				if (_trace != null && _trace.Mode != AiTraceMode.Off)
				{
						_trace.WriteLine($"[RUN_BASE] model={chosenModelOrDeployment} reasoning={reasoningOption}");
						_trace.WriteLine($"[INSTRUCTIONS_BASE] len={(instructions?.Length ?? 0)} sha256={AiTraceLogger.Sha256(instructions)}");
						_trace.WriteLine($"[USER_PROMPT_BASE] len={sb.Length} sha256={AiTraceLogger.Sha256(sb.ToString())}");
						if (_trace.Mode == AiTraceMode.Verbose)
						{
								_trace.WriteLine("[USER_PROMPT_BASE_TEXT_BEGIN]");
								_trace.WriteLine(sb.ToString());
								_trace.WriteLine("[USER_PROMPT_BASE_TEXT_END]");
						}
				}

				// The base request uses only the first four base tools, adds the simulation
				// authoring reference tool, and adds the reference search tool only when
				// references exist.
				var requestTools = new List<ResponseTool>(_baseTools.Take(4));
				requestTools.Add(SimulationAuthoringReference.CreateTool());
				if (_references != null)
						requestTools.Add(_references.SearchTool);

				// PreviousResponseId chains this request to the last response. When it is null,
				// the request starts a new conversation.
				ResponseCreationOptions options = new ResponseCreationOptions
				{
						Instructions = instructions,
						PreviousResponseId = _previousResponseId
				};

				foreach (var t in requestTools)
						options.Tools.Add(t);

				AiReasoningOptions.ApplyReasoning(reasoningOption, chosenModelOrDeployment, options);

				OpenAIResponse response;
				try
				{
						response = await AiDiagnosticsLog.CreateResponseLoggedAsync(
								client, input, options, token, nameof(GenerateBaseLessonAsync));
				}
				catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
				{
						options.ReasoningOptions = null;
						response = await AiDiagnosticsLog.CreateResponseLoggedAsync(
								client, input, options, token, nameof(GenerateBaseLessonAsync));
				}
				// Incremented once whether or not the reasoning fallback ran, so the retry is not
				// counted as a separate call.
				_modelCallsThisRun++;
				// Continues the response through any tool calls the model makes, using the same
				// tools and instructions, with 100 as the final argument. The response that comes
				// back is the one used for chaining and output.
				response = await RunToolLoopAsync(
						client,
						response,
						chosenModelOrDeployment,
						reasoningOption,
						requestTools,
						instructions,
						token,
						100);

				// Stored after the tool loop so the next request chains to the last response in
				// the exchange. A null response clears the chain.
				_previousResponseId = response?.Id;

				string rawOutput = ExtractAssistantText(response) ?? string.Empty;
				string json = ExtractJsonBlock(rawOutput);

				if (!string.IsNullOrEmpty(json))
				{
						// Strips inline markers of the form 【n†label】 or 【n:m†label】 that the
						// model may put into text, so they do not break the JSON.
						json = Regex.Replace(json, @"【\d+(?::\d+)?†[^】]+】", string.Empty);
				}

				return json;
		}


		// ------------------ GENERAL GENERATION (modify/correct) ------------------

		public async Task<LessonServiceResult> GenerateLessonWorkflowAsync(string userInput, IEnumerable<UploadedAssistantFile> refFiles, string model, ReasoningOption reasoningOption, LessonAssistant.LessonGenerationMode mode, LessonAssistant.AddToLessonRequest addToLessonRequest, string invalidResponseHintFromAssistant, IProgress<string> logProgress, IProgress<string> busyProgress, CancellationToken token)
		{
				// Public entry point for modify/correct runs, with the same diagnostics pattern as
				// the base lesson. The mode goes into the run label, so each run can be told apart
				// in the log.
				var diagnostics = AiDiagnosticsLog.BeginRun("Lessons", $"[{mode}] " + userInput, model, reasoningOption?.ToString());
				try
				{
						// These resets happen before the core runs, so every request in this run
						// sends examples again.
						_examplesSentForTypes.Clear();
						_structureExampleSent = false;
						_ignoredSbids = LessonForAi.OrphanedStoryboardIds(StateData.Lesson);
						if (_ignoredSbids.Count > 0)
								diagnostics.Event("orphans_ignored", new Dictionary<string, object> { ["count"] = _ignoredSbids.Count });

						try
						{
								// Both progress sinks and the add-to-lesson request go straight to
								// the core. This wrapper adds only the diagnostics and the per-run
								// resets.
								var result = await GenerateLessonWorkflowCoreAsync(
										userInput, refFiles, model, reasoningOption, mode, addToLessonRequest,
										invalidResponseHintFromAssistant, logProgress, busyProgress, token);
								diagnostics.SetOutcome(DescribeOutcome(result));
								return result;
						}
						catch (OperationCanceledException)
						{
								diagnostics.SetOutcome("canceled");
								throw;
						}
						catch (Exception ex)
						{
								diagnostics.SetOutcome("failed: " + ex.Message);
								throw;
						}
				}
				finally
				{
						diagnostics?.Dispose();
				}
		}

		#endregion
  }
}
