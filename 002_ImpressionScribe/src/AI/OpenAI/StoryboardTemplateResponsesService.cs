/*
 * Generates a storyboard template by sending a fixed system prompt and a request-built user prompt
 * to an OpenAI Responses model, then turning the reply into a spec and final HTML. GenerateAsync
 * drives the flow: one initial call, then RunToolLoopAsync for up to ten chained rounds that
 * answer get_template_reference calls, then ExtractAssistantText, ParseSpec or RecoverSpec,
 * EnsureSpecDefaults, the assembler and the validator. Response clients are cached per model name
 * and reused across calls. Parsing tolerates markdown fences and surrounding prose by scanning for
 * balanced JSON objects around known property names. Reasoning options are attached to each
 * request and dropped for one retry when the service rejects them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using OpenAI.Responses;
using System.Text.Json;
using System.Reflection;

namespace ImpressionScribe.AI.OpenAI
{
	public sealed class StoryboardTemplateResponsesService
	{
		private readonly IAiSession _session;
		private string _defaultModelOrDeployment;
		/// <summary>
		/// Holds one response client per model or deployment name. Keys compare ignoring case, so
		/// "GPT-5" and "gpt-5" share a client. Entries are added by the constructor and by
		/// GetClient and are never removed.
		/// </summary>
		private readonly Dictionary<string, OpenAIResponseClient> _clients = new Dictionary<string, OpenAIResponseClient>(StringComparer.OrdinalIgnoreCase);
		private readonly StoryboardTemplateAssembler _assembler = new StoryboardTemplateAssembler();

		public StoryboardTemplateResponsesService(IAiSession session, string defaultModelOrDeployment = "gpt-5")
		{
			_session = session ?? throw new ArgumentNullException(nameof(session));
			// The default is chosen in this order: a non-blank argument (trimmed), then the
			// session's default, then "gpt-5". Only the argument is trimmed; the session default
			// is used as it is. Example: passing "  gpt-4o " stores "gpt-4o" as the default.
			_defaultModelOrDeployment = string.IsNullOrWhiteSpace(defaultModelOrDeployment) ? session.DefaultModelOrDeployment ?? "gpt-5" : defaultModelOrDeployment.Trim();
			// The default client is created eagerly, so GetClient finds it in the cache without
			// calling the session again.
			_clients[_defaultModelOrDeployment] = _session.GetResponsesClient(_defaultModelOrDeployment);
		}

		public async Task<StoryboardTemplateGenerationResult> GenerateAsync(
			StoryboardTemplateGenerationRequest request,
			string modelOrDeployment,
			ResponseReasoningEffortLevel reasoning,
			CancellationToken token = default)
		{
			if (request == null)
			{
				throw new ArgumentNullException(nameof(request));
			}

			// Applies the same blank-to-default and trim rule as GetClient, so the name used for
			// reasoning checks matches the cache key.
			var chosen = string.IsNullOrWhiteSpace(modelOrDeployment) ? _defaultModelOrDeployment : modelOrDeployment.Trim();
			var options = new ResponseCreationOptions
			{
				Instructions = BuildSystemPrompt(request)
			};

			// ReasoningHandler decides whether reasoning options are added for the chosen model;
			// the catch below clears them if the service rejects them.
			ReasoningHandler.MaybeAttachReasoning(chosen, options, reasoning);
			// The same tool list is later passed to RunToolLoopAsync, so every follow-up request
			// offers the model the identical tool.
			var tools = BuildTools();
			foreach (var t in tools)
			{
				options.Tools.Add(t);
			}

			// A single user message carries the whole request-specific prompt, while the system
			// prompt travels separately as Instructions.
			var input = new List<ResponseItem>
			{
				ResponseItem.CreateUserMessageItem(new List<ResponseContentPart>
				{
					ResponseContentPart.CreateInputTextPart(BuildUserPrompt(request))
				})
			};

			OpenAIResponse response;
			try
			{
				response = await GetClient(chosen).CreateResponseAsync(input, options, token).ConfigureAwait(false);
			}
			catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
			{
				// Only failures that ReasoningHandler classifies as reasoning-unsupported get this
				// one retry without reasoning. Any other exception, or a second failure,
				// propagates to the caller. The cleared setting affects only this request, because
				// each tool-loop round builds fresh options.
				options.ReasoningOptions = null;
				response = await GetClient(chosen).CreateResponseAsync(input, options, token).ConfigureAwait(false);
			}

			// Instructions are passed again because each follow-up builds new options. The loop
			// returns the last response, which may still hold unanswered calls if all ten rounds
			// were used.
			response = await RunToolLoopAsync(GetClient(chosen), response, tools, chosen, reasoning, options.Instructions, token).ConfigureAwait(false);

			// A missing message yields an empty string. That makes ParseSpec throw and RecoverSpec
			// throw again, so GenerateAsync fails rather than returning an empty template.
			var text = ExtractAssistantText(response) ?? string.Empty;
			var warnings = new List<string>();
			GeneratedStoryboardTemplateSpec spec;
			try
			{
				spec = ParseSpec(text);
			}
			catch (Exception ex)
			{
				// Recovery keeps the parse error message as a warning. RecoverSpec also puts its
				// own warning in spec.Warnings, so a recovered result reports two parse-related
				// warnings. If nothing can be recovered, RecoverSpec throws and generation fails.
				spec = RecoverSpec(text, request, ex);
				warnings.Add("Recovered template content after the model returned invalid JSON: " + ex.Message);
			}
			// Defaults are filled before assembly, so the assembler never sees a blank summary,
			// directions or button text.
			EnsureSpecDefaults(spec, request);

			var finalHtml = _assembler.AssembleGeneratedTemplate(request, spec);
			// Warnings come in this order: parse recovery, then validation of the assembled HTML,
			// then warnings the model returned in the spec.
			warnings.AddRange(StoryboardTemplateValidator.Validate(finalHtml));
			if (spec.Warnings != null)
			{
				warnings.AddRange(spec.Warnings);
			}

			return new StoryboardTemplateGenerationResult
			{
				TemplateHtml = finalHtml,
				Summary = spec.Summary ?? string.Empty,
				Warnings = warnings,
				Spec = spec
			};
		}

		/// <summary>
		/// Creates a client on first use and caches it under the normalized name. A blank name maps
		/// to the default, which the constructor already cached.
		/// </summary>
		private OpenAIResponseClient GetClient(string modelOrDeployment)
		{
			var chosen = string.IsNullOrWhiteSpace(modelOrDeployment) ? _defaultModelOrDeployment : modelOrDeployment.Trim();
			if (!_clients.TryGetValue(chosen, out var client))
			{
				client = _session.GetResponsesClient(chosen);
				_clients[chosen] = client;
			}
			return client;
		}

		/// <summary>
		/// Tries each candidate from ExtractJsonObjects in order and returns the first one that
		/// deserializes. Because the sequence is lazy, later candidates are never scanned once one
		/// succeeds. Property names match ignoring case, so the camelCase names in the system
		/// prompt's schema bind to the spec. If every candidate fails, the last exception is
		/// rethrown; if there were no candidates, an InvalidOperationException reports that no
		/// object was found.
		/// </summary>
		private static GeneratedStoryboardTemplateSpec ParseSpec(string text)
		{
			Exception? lastParseException = null;
			foreach (var candidate in ExtractJsonObjects(text))
			{
				if (string.IsNullOrWhiteSpace(candidate))
				{
					continue;
				}

				try
				{
					var options = new JsonSerializerOptions { PropertyNameCaseInsensitive = true };
					var spec = JsonSerializer.Deserialize<GeneratedStoryboardTemplateSpec>(candidate, options)
							   ?? throw new InvalidOperationException("The model returned an empty template specification.");
					// Null lists are replaced so callers can enumerate Fields and Warnings without
					// null checks.
					spec.Fields ??= new List<StoryboardTemplateFieldSpec>();
					spec.Warnings ??= new List<string>();
					return spec;
				}
				catch (Exception ex)
				{
					lastParseException = ex;
				}
			}

			throw lastParseException ?? new InvalidOperationException("The model did not return a JSON object.");
		}

		/// <summary>
		/// Yields candidate JSON object strings. First comes the whole fence-stripped text when it
		/// starts with '{' and ends with '}', then an enclosing object for each occurrence of each
		/// known property marker. The same object can be yielded several times, and ParseSpec
		/// simply tries it again. Example: for "Here:
		/// {"summary":"x","fields":[{"description":"d"}]}" the first branch is skipped, "summary"
		/// yields the full object, and "description" is skipped because its nearest '{' is nested.
		/// </summary>
		private static IEnumerable<string> ExtractJsonObjects(string text)
		{
			var normalized = StripMarkdownFence(text);
			if (string.IsNullOrWhiteSpace(normalized))
			{
				yield break;
			}

			var trimmed = normalized.Trim();
			if (trimmed.StartsWith("{", StringComparison.Ordinal) && trimmed.EndsWith("}", StringComparison.Ordinal))
			{
				yield return trimmed;
			}

			// Markers include their quotes and are matched ignoring case. A match inside a string
			// value also counts; any object found that way still has to pass deserialization.
			foreach (var marker in new[] { "\"viewerHtml\"", "\"script\"", "\"css\"", "\"layoutMarkup\"", "\"templateHtml\"", "\"summary\"", "\"fields\"", "\"description\"" })
			{
				var markerIndex = normalized.IndexOf(marker, StringComparison.OrdinalIgnoreCase);
				while (markerIndex >= 0)
				{
					// Scan back from the marker to the nearest preceding '{' and try to read a
					// balanced object from there. If the marker sits inside a nested object, that
					// inner object is skipped, so it is never taken for the whole spec.
					var start = normalized.LastIndexOf('{', markerIndex);
					// When no '{' precedes the marker, start is -1 and ExtractBalancedObject
					// returns empty, so nothing is yielded for that occurrence.
					var candidate = IsOuterObject(normalized, start) ? ExtractBalancedObject(normalized, start) : string.Empty;
					if (!string.IsNullOrWhiteSpace(candidate))
					{
						yield return candidate;
					}

					// Resumes the search after this occurrence, so each occurrence of the marker
					// is tried exactly once.
					markerIndex = normalized.IndexOf(marker, markerIndex + marker.Length, StringComparison.OrdinalIgnoreCase);
				}
			}
		}

		/// <summary>
		/// Builds a spec from non-JSON output: the HTML slice from ExtractTemplateHtml if there is
		/// one, otherwise the whole fence-stripped reply. When neither yields text, the original
		/// parse exception is kept as the inner exception.
		/// </summary>
		private static GeneratedStoryboardTemplateSpec RecoverSpec(string text, StoryboardTemplateGenerationRequest request, Exception parseException)
		{
			var recoveredHtml = ExtractTemplateHtml(text);
			var spec = new GeneratedStoryboardTemplateSpec
			{
				Summary = "Recovered generated storyboard template content.",
				TemplateHtml = recoveredHtml,
				Description = request?.Prompt,
				Warnings = new List<string> { "The model response was not valid JSON, so the editor is showing the recovered raw template content." }
			};

			if (string.IsNullOrWhiteSpace(recoveredHtml))
			{
				// With no recognized tag, the whole reply becomes the template text, so plain HTML
				// or prose is still returned.
				spec.TemplateHtml = StripMarkdownFence(text).Trim();
			}

			if (string.IsNullOrWhiteSpace(spec.TemplateHtml))
			{
				throw new InvalidOperationException("The model returned invalid JSON and no recoverable template content.", parseException);
			}

			return spec;
		}

		/// <summary>
		/// Cuts the reply down to template markup. The slice starts at the earliest of four opening
		/// tags. It ends after the last closing storyboard-definition tag, or at the end of the
		/// text when that tag is missing or lies before the start. Example: "Sure! &lt;meta
		/// ...&gt;...&lt;/storyboard-definition&gt; Done." returns the part from "&lt;meta" through
		/// the closing tag, without "Sure!" or "Done.".
		/// </summary>
		private static string ExtractTemplateHtml(string text)
		{
			var trimmed = StripMarkdownFence(text);
			if (string.IsNullOrWhiteSpace(trimmed))
			{
				return string.Empty;
			}

			var scriptIndex = trimmed.IndexOf("<script", StringComparison.OrdinalIgnoreCase);
			var metaIndex = trimmed.IndexOf("<meta", StringComparison.OrdinalIgnoreCase);
			var viewerIndex = trimmed.IndexOf("<div id=\"viewer\"", StringComparison.OrdinalIgnoreCase);
			var definitionIndex = trimmed.IndexOf("<storyboard-definition", StringComparison.OrdinalIgnoreCase);
			// A missing tag gives -1, which MinPositive ignores; a result of -1 means none of the
			// four tags appear.
			var start = MinPositive(scriptIndex, metaIndex, viewerIndex, definitionIndex);
			if (start < 0)
			{
				return string.Empty;
			}

			var definitionEnd = trimmed.LastIndexOf("</storyboard-definition>", StringComparison.OrdinalIgnoreCase);
			if (definitionEnd >= start)
			{
				return trimmed.Substring(start, definitionEnd + "</storyboard-definition>".Length - start).Trim();
			}

			return trimmed.Substring(start).Trim();
		}

		/// <summary>
		/// Removes a leading markdown fence only when the trimmed text starts with three backticks.
		/// The opening line, including any language tag, is dropped, and everything from the last
		/// fence onward is cut. Example: "```json\n{...}\n```" becomes "{...}". Text that does not
		/// start with a fence is only trimmed.
		/// </summary>
		private static string StripMarkdownFence(string text)
		{
			if (string.IsNullOrWhiteSpace(text))
			{
				return string.Empty;
			}

			var trimmed = text.Trim();
			if (!trimmed.StartsWith("```", StringComparison.Ordinal))
			{
				return trimmed;
			}

			var newline = trimmed.IndexOf('\n');
			// A one-line fenced reply has no opening line to drop, so only the surrounding
			// backticks are trimmed.
			if (newline < 0)
			{
				return trimmed.Trim('`').Trim();
			}

			var withoutOpening = trimmed.Substring(newline + 1);
			var closingFence = withoutOpening.LastIndexOf("```", StringComparison.Ordinal);
			if (closingFence >= 0)
			{
				withoutOpening = withoutOpening.Substring(0, closingFence);
			}

			return withoutOpening.Trim();
		}

		/// <summary>
		/// Returns the text from start through the brace that brings the depth back to zero. It
		/// returns empty when start is not a '{' or the object never closes. Braces inside
		/// double-quoted strings are ignored, and inside a string a backslash skips the next
		/// character. Example: for {"a":"}"} the quoted '}' is skipped and all nine characters are
		/// returned.
		/// </summary>
		private static string ExtractBalancedObject(string text, int start)
		{
			if (string.IsNullOrEmpty(text) || start < 0 || start >= text.Length || text[start] != '{')
			{
				return string.Empty;
			}

			var inString = false;
			var escaped = false;
			var depth = 0;
			for (int i = start; i < text.Length; i++)
			{
				var ch = text[i];
				if (inString)
				{
					if (escaped)
					{
						escaped = false;
					}
					else if (ch == '\\')
					{
						escaped = true;
					}
					else if (ch == '"')
					{
						inString = false;
					}
					continue;
				}

				if (ch == '"')
				{
					inString = true;
				}
				else if (ch == '{')
				{
					depth++;
				}
				else if (ch == '}')
				{
					depth--;
					if (depth == 0)
					{
						return text.Substring(start, i - start + 1);
					}
				}
			}

			return string.Empty;
		}

		/// <summary>
		/// True when the '{' at start lies inside no other object: every object read from an earlier
		/// '{' at the outer level closes before it.
		/// </summary>
		private static bool IsOuterObject(string text, int start)
		{
			// Walks the top-level objects from the first '{' in the text, jumping over each
			// balanced object. Example: in "{a}{b{c}}", start 3 is reached exactly and counts as
			// outer, while start 5 falls inside the object spanning 3 to 8 and counts as nested.
			// An earlier '{' that never closes makes the result false for every later start.
			var outer = text.IndexOf('{');
			while (outer >= 0 && outer < start)
			{
				var length = ExtractBalancedObject(text, outer).Length;
				if (length == 0 || outer + length > start)
				{
					return false;
				}

				outer = text.IndexOf('{', outer + length);
			}

			return outer == start;
		}

		/// <summary>
		/// Returns the smallest non-negative value, or -1 when every value is negative. Zero
		/// counts, so a tag at the very start of the text is found.
		/// </summary>
		private static int MinPositive(params int[] values)
		{
			var min = -1;
			foreach (var value in values)
			{
				if (value < 0)
				{
					continue;
				}

				if (min < 0 || value < min)
				{
					min = value;
				}
			}
			return min;
		}

		/// <summary>
		/// Fills only blank fields and leaves model-supplied values alone. With a null Title the
		/// summary reads "Generated a storyboard template for .". The request must be non-null;
		/// GenerateAsync has already checked that.
		/// </summary>
		private static void EnsureSpecDefaults(GeneratedStoryboardTemplateSpec spec, StoryboardTemplateGenerationRequest request)
		{
			if (string.IsNullOrWhiteSpace(spec.Summary))
			{
				spec.Summary = "Generated a storyboard template for " + request.Title + ".";
			}

			if (string.IsNullOrWhiteSpace(spec.Description))
			{
				spec.Description = request.Prompt;
			}

			if (string.IsNullOrWhiteSpace(spec.StudentDirections))
			{
				spec.StudentDirections = "Complete the activity on the screen.";
			}

			if (string.IsNullOrWhiteSpace(spec.CompleteDirections))
			{
				spec.CompleteDirections = "Activity complete.";
			}

			if (string.IsNullOrWhiteSpace(spec.ButtonText))
			{
				spec.ButtonText = "Mark Complete";
			}
		}

		/// <summary>
		/// The JSON schema here names the properties that ParseSpec binds and that
		/// ExtractJsonObjects uses as markers. The tool name get_template_reference must match the
		/// tool declared in BuildTools and dispatched in ExecuteFunction, so these must change
		/// together.
		/// </summary>
		private static string BuildSystemPrompt(StoryboardTemplateGenerationRequest request)
		{
			return "\nYou design importable Impression Scribe storyboard templates.\n\nImportant:\n- Return one JSON object only. No markdown, no prose outside JSON.\n- Prefer returning script, css, viewerHtml, and layoutMarkup. The app owns the final template wrapper and inserts viewerHtml into <div id=\"viewer\">.\n- Use templateHtml only as a legacy recovery fallback when section output is impossible.\n- You decide the learner experience, editor fields, field captions, descriptions, defaults, JavaScript, CSS, and storyboard-definition.\n- Do not invent framework classes, JavaScript APIs, or storyboard-definition controls.\n- Do not invent storyboard-definition attributes. In particular, Sequencer controls do not support itemCaption; use a matching *SequencerItem child with description.\n- SectionTitle is a structural editor control. Put its visible label in the caption attribute, for example <SectionTitle caption=\"Button\"></SectionTitle>. Never place the label as inner text such as <SectionTitle>Button</SectionTitle>.\n- Every item-definition element and author-editable storyboard-definition control should include <meta name=\"description\">...</meta> explaining what the item or property is for.\n- If an existing template is provided in the user prompt, modify that template instead of regenerating from scratch. Treat its current script, css, viewerHtml, layoutMarkup, class name, player, property names, and behavior as authoritative unless the user specifically asks to replace them.\n- For existing-template edits, preserve unrelated code, CSS, layout controls, metadata, viewer markup, and field property names. Change only what is needed for the new prompt.\n- For existing-template edits, return the complete modified script/css/viewerHtml/layoutMarkup sections, not only a diff.\n- Keep fields practical for an instructional designer editing the storyboard.\n- For new templates, use the selected category and subtype exactly.\n- For new templates, use the selected player exactly. Do not switch to a different bcf player unless the requested behavior is impossible with the selected player, and add a warning if you must switch.\n- For existing-template edits, preserve the template's current category and player unless the user specifically asks to change them.\n- If a request needs branching, custom navigation, feedback panels, simulation state, menus, or anything beyond stock questions, use the get_template_reference tool before finalizing.\n- If request-specific examples are provided in the user prompt, use those examples as the functional behavior guide. Do not stop at static viewerHtml when the request describes clicks, animation, sequencing, reveal, navigation, or completion logic.\n\nFramework context:\n- Every template becomes one HTML-like file containing script, style, meta template-title, div id=\"viewer\", and storyboard-definition.\n- Do not leave the viewer markup to JavaScript only. Return meaningful learner-facing starter markup in viewerHtml. Runtime JavaScript may update it later.\n- The runtime passes viewer constructors the outer content container selector. Viewer code must resolve and render inside the existing #viewer element within that container. Do not clear the outer container, because that removes the template style tag.\n- Do not create duplicate id=\"viewer\" elements. Keep exactly one viewer wrapper and place custom learner markup inside it.\n- Viewer classes extend BaseViewer and are registered with Shell.UI_CONTROLLER.setTemplateViewerClass.\n- Layout/story display templates normally use bcf.BasePlayer.\n- Multiple-choice questions use bcf.MultipleChoicePlayer and these key properties: Question, Answer, Distractor1 through Distractor9.\n- Multiple-select questions use bcf.MultipleSelectPlayer and these key properties: Question, Response1 through Response9, Response1Correct through Response9Correct.\n- Matching questions use bcf.MatchingPlayer and these key properties: Directions, Question1 through Question9, Answer1 through Answer9, optional Distractor.\n- Persisted storyboard values are stored in sb.properties. Use getValue/setValue with the exact author-facing property names you define in storyboard-definition.\n- Layout terms in the user's request are not always XML tag names. For example, when the user says an item in a Sequencer, the XML element must be SequencerItem. AudioSequencer, VideoSequencer, and TimeSequencer also require matching AudioSequencerItem, VideoSequencerItem, and TimeSequencerItem children. Use get_template_reference(\"layout-controls\") when building collection-style editor fields.\n\nReturn JSON schema:\n{\n  \"summary\": \"short human-readable summary\",\n  \"script\": \"viewer class JavaScript. May include script tags, but script body is preferred.\",\n  \"css\": \"CSS rules. Scope selectors under #viewer. May include style tags, but style body is preferred.\",\n  \"viewerHtml\": \"inner HTML that the app will place inside <div id='viewer'>. Must contain real tags for the initial learner view.\",\n  \"layoutMarkup\": \"one <Layout category='...'>...</Layout> element containing editor controls. Do not wrap in storyboard-definition.\",\n  \"templateHtml\": \"legacy fallback complete template file. Leave blank when script/css/viewerHtml/layoutMarkup are provided.\",\n  \"description\": \"template purpose for the Layout Description node\",\n  \"studentDirections\": \"directions before completion\",\n  \"completeDirections\": \"directions after completion\",\n  \"buttonText\": \"completion button text for non-question layouts\",\n  \"stylingNotes\": \"brief visual intent\",\n  \"fields\": [\n    {\n      \"controlType\": \"TextField | Asset | Checkbox | StoryboardLocation | StoryboardRange | List | Number\",\n      \"propertyName\": \"valid property name\",\n      \"caption\": \"editor caption\",\n      \"defaultValue\": \"starter value\",\n      \"description\": \"editor field help\",\n      \"required\": true,\n      \"multiline\": true,\n      \"spellcheck\": true\n    }\n  ],\n  \"warnings\": []\n}";
		}

		private static string BuildUserPrompt(StoryboardTemplateGenerationRequest request)
		{
			// An existing template switches the mode sentence and is appended in an html-fenced
			// block at the end of the prompt.
			var hasExistingTemplate = !string.IsNullOrWhiteSpace(request.ExistingTemplateHtml);
			var modeInstruction = hasExistingTemplate
				? "Modify the existing storyboard template according to the prompt. Preserve unrelated behavior and markup. Return the complete modified script, css, viewerHtml, and layoutMarkup sections."
				: "Create a storyboard template. Return script, css, viewerHtml, and layoutMarkup sections.";
			var existingTemplateSection = hasExistingTemplate
				? "\nExisting template to modify:\n```html\n" + request.ExistingTemplateHtml + "\n```\n"
				: string.Empty;

			// Null request fields become empty text. The player line shows "BasePlayer" when
			// PlayerType is null, but DescriptionFor and GetStartupReference receive the raw
			// value, which may be null.
			return "\n" + modeInstruction
				+ "\nThe app will place viewerHtml inside the base template's <div id=\"viewer\">[PUT HTML HERE]</div>.\n\nTitle: " + (request.Title ?? string.Empty)
				+ "\nCategory: " + (request.Category ?? string.Empty)
				+ "\nQuestion subtype, if any: " + (request.Subtype ?? string.Empty)
				+ "\nSelected player: " + (request.PlayerType ?? "BasePlayer")
				+ "\nSelected player description: " + StoryboardTemplatePlayers.DescriptionFor(request.PlayerType)
				+ "\nVisual style: " + (request.VisualStyle ?? string.Empty)
				+ "\n\nUser request:\n" + (request.Prompt ?? string.Empty)
				+ "\n\nInteraction details:\n" + (request.InteractionDetails ?? string.Empty)
				+ "\n\nRequested editor fields or authoring notes:\n" + (request.EditorFieldsHint ?? string.Empty)
				+ "\n\nCategory guidance:\n" + CategoryGuidance(request)
				+ "\n\nPlayer guidance:\n" + PlayerGuidance(request)
				+ "\n\nInitial framework reference:\n" + StoryboardTemplateReferenceProvider.GetStartupReference(request.PlayerType)
				+ "\n\nRequest-specific examples:\n" + RequestSpecificReferences(request)
				+ "\n" + existingTemplateSection;
		}

		/// <summary>
		/// Chooses extra reference topics by keyword matching over the prompt, interaction details
		/// and field hints joined together. Matching is by substring, so "stepping" matches "step"
		/// and "pathway" matches "path". Example: "reveal the steps" adds both sequencer topics,
		/// while "timeline" alone adds only child-collection-example. Returns "(none)" when no
		/// keyword matches; otherwise the references are joined by blank lines.
		/// </summary>
		private static string RequestSpecificReferences(StoryboardTemplateGenerationRequest request)
		{
			var topics = new List<string>();
			var combined = string.Join(" ", new[]
			{
				request?.Prompt ?? string.Empty,
				request?.InteractionDetails ?? string.Empty,
				request?.EditorFieldsHint ?? string.Empty
			}).ToLowerInvariant();

			if (ContainsAny(combined, "sequencer", "sequence", "step", "steps", "procedure", "timeline", "reveal", "reveals", "progressive", "advance", "animate", "arrow"))
			{
				topics.Add("child-collection-example");
			}

			if (ContainsAny(combined, "sequencer", "sequence", "step", "steps", "procedure", "reveal", "reveals", "progressive", "advance", "animate", "arrow"))
			{
				topics.Add("sequencer-progressive-reveal-example");
			}

			if (ContainsAny(combined, "destination", "location", "jump", "navigate", "navigation", "branch", "branching", "path", "paths", "storyboard location"))
			{
				topics.Add("location-navigation-example");
			}

			if (topics.Count == 0)
			{
				return "(none)";
			}

			return string.Join(Environment.NewLine + Environment.NewLine,
				topics.Distinct(StringComparer.OrdinalIgnoreCase).Select(StoryboardTemplateReferenceProvider.GetReference));
		}

		/// <summary>
		/// Returns false for blank text or a null term array, and blank terms never match.
		/// </summary>
		private static bool ContainsAny(string text, params string[] terms)
		{
			if (string.IsNullOrWhiteSpace(text) || terms == null)
			{
				return false;
			}

			return terms.Any(term => !string.IsNullOrWhiteSpace(term) && text.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0);
		}

		/// <summary>
		/// Category is trimmed and lower-cased before comparison. For the question category with a
		/// stock question player, the subtype alone picks the text, so any subtype other than
		/// matching or multiple-select gets multiple-choice guidance, whatever the player. Unknown
		/// or blank categories fall through to general layout guidance.
		/// </summary>
		private static string CategoryGuidance(StoryboardTemplateGenerationRequest request)
		{
			var category = (request.Category ?? string.Empty).Trim().ToLowerInvariant();
			var subtype = (request.Subtype ?? string.Empty).Trim().ToLowerInvariant();
			var isQuestionPlayer = IsQuestionPlayer(request.PlayerType);

			if (category == "question" && isQuestionPlayer)
			{
				if (subtype == "matching")
				{
					return "Design a matching question. Suggest clear prompt/match pairs and concise directions. Use only MatchingPlayer property names in the fields.";
				}

				if (subtype == "multiple-select")
				{
					return "Design a multiple-select question. Suggest response text and which responses should be marked correct. Use only MultipleSelectPlayer property names in the fields.";
				}

				return "Design a multiple-choice question. Suggest one correct answer and useful distractors. Use only MultipleChoicePlayer property names in the fields.";
			}

			if (category == "question")
			{
				return "The template is categorized as a question for author organization, but the selected player is not one of the stock question players. Use the selected player and create the needed author-facing fields without forcing the design into a stock question pattern.";
			}

			if (category == "interaction")
			{
				return "Design an interactive storyboard. Focus on learner action, state changes, feedback, and fields an author would need to configure the activity.";
			}

			if (category == "menu" || category == "container")
			{
				return "Design a navigation or grouping storyboard. Focus on instructional purpose, labels, and fields an author would edit.";
			}

			if (category == "presentation")
			{
				return "Design a presentation storyboard. Focus on sequencing, narration or speaker-style content, media, and author-editable display fields.";
			}

			if (category == "simulation")
			{
				return "Design a simulation storyboard. Focus on scenario state, learner decisions, feedback, and configurable steps or conditions.";
			}

			if (category == "other")
			{
				return "Design a custom storyboard template. Preserve the requested purpose and choose practical author-facing fields without assuming a built-in interaction pattern.";
			}

			return "Design a general layout/storyboard display. Prefer a small set of reusable fields such as heading, body text, image, and button text unless the request requires more.";
		}

		/// <summary>
		/// Player names are trimmed but compared case-sensitively, unlike categories. A blank or
		/// unrecognized player gets BasePlayer guidance; for example, "matchingplayer" falls
		/// through to the BasePlayer text.
		/// </summary>
		private static string PlayerGuidance(StoryboardTemplateGenerationRequest request)
		{
			var player = string.IsNullOrWhiteSpace(request.PlayerType) ? "BasePlayer" : request.PlayerType.Trim();
			if (player == "MultipleChoicePlayer")
			{
				return "Instantiate bcf.MultipleChoicePlayer. Use it only for standard single-answer scored questions with Question, Answer, and Distractor fields.";
			}

			if (player == "MultipleSelectPlayer")
			{
				return "Instantiate bcf.MultipleSelectPlayer. Use it for standard scored questions where several responses may be correct.";
			}

			if (player == "MatchingPlayer")
			{
				return "Instantiate bcf.MatchingPlayer. Use it for standard matching activities with Question/Answer pairs.";
			}

			if (player == "CanvasPlayer")
			{
				return "Instantiate bcf.CanvasPlayer only when the generated code follows the canvas player reference. Use canvas fields for visual placement or object-driven interaction.";
			}

			if (player == "SimulationPlayer")
			{
				return "Instantiate bcf.SimulationPlayer only when the generated code follows the simulation reference. For simple branching with feedback, BasePlayer may be more appropriate only if the selected player is changed with a warning.";
			}

			if (player == "MenuPlayer")
			{
				return "Instantiate bcf.MenuPlayer only when the generated code follows the menu player reference. Use it for navigation/menu screens rather than scored questions.";
			}

			return "Instantiate bcf.BasePlayer. Use this for custom presentations, branching, feedback panels, storyboard location navigation, and interactions that do not fit a stock question player.";
		}

		/// <summary>
		/// Uses the same case-sensitive comparison as PlayerGuidance; only the three stock question
		/// players return true.
		/// </summary>
		private static bool IsQuestionPlayer(string playerType)
		{
			var player = string.IsNullOrWhiteSpace(playerType) ? string.Empty : playerType.Trim();
			return player == "MultipleChoicePlayer"
				   || player == "MultipleSelectPlayer"
				   || player == "MatchingPlayer";
		}

		/// <summary>
		/// Answers the model's function calls until a response contains none. Each round runs every
		/// call with a new call id once and sends all outputs in one request chained by
		/// PreviousResponseId, with the same instructions, tools and reasoning. The loop stops
		/// after maxToolRounds rounds or when no call had a usable id. In either case it returns
		/// the last response, even if that response still asks for tools.
		/// </summary>
		private async Task<OpenAIResponse> RunToolLoopAsync(
			OpenAIResponseClient client,
			OpenAIResponse response,
			IReadOnlyList<ResponseTool> requestTools,
			string chosenModel,
			ResponseReasoningEffortLevel reasoning,
			string instructions,
			CancellationToken token,
			int maxToolRounds = 10)
		{
			if (client == null)
			{
				throw new ArgumentNullException(nameof(client));
			}

			if (response == null)
			{
				throw new ArgumentNullException(nameof(response));
			}

			var rounds = 0;
			// rounds++ compares the old value, so with the default of 10 the body runs at most ten
			// times.
			while (rounds++ < maxToolRounds)
			{
				if (!TryGetFunctionCalls(response, out var calls))
				{
					break;
				}

				// Cancellation is checked before any tools run, so a cancelled request does not
				// start another round.
				token.ThrowIfCancellationRequested();

				var outputs = new List<ResponseItem>();
				var execIds = new HashSet<string>(StringComparer.Ordinal);

				foreach (var call in calls)
				{
					var callId = GetFunctionCallId(call);
					// A call without an id cannot be answered, and a repeated id is answered only
					// once per round.
					if (string.IsNullOrWhiteSpace(callId) || !execIds.Add(callId))
					{
						continue;
					}

					var outputText = ExecuteFunction(call);
					// A null tool result is sent as empty text, since the output item needs a
					// string.
					outputs.Add(ResponseItem.CreateFunctionCallOutputItem(callId, outputText ?? string.Empty));
				}

				if (outputs.Count == 0)
				{
					break;
				}

				var followup = new ResponseCreationOptions
				{
					PreviousResponseId = response.Id,
					Instructions = instructions
				};

				// Each round gets fresh options, so reasoning removed after a rejection in an
				// earlier request is attached again and may be rejected and retried again.
				ReasoningHandler.MaybeAttachReasoning(chosenModel, followup, reasoning);
				foreach (var tool in requestTools)
				{
					followup.Tools.Add(tool);
				}

				try
				{
					response = await client.CreateResponseAsync(outputs, followup, token).ConfigureAwait(false);
				}
				catch (Exception ex) when (ReasoningHandler.LooksLikeReasoningUnsupported(ex))
				{
					followup.ReasoningOptions = null;
					response = await client.CreateResponseAsync(outputs, followup, token).ConfigureAwait(false);
				}
			}

			return response;
		}

		/// <summary>
		/// Collects every function call in the output and ignores messages and other item types.
		/// Returns false with an empty list when the response or its output is null.
		/// </summary>
		private static bool TryGetFunctionCalls(OpenAIResponse response, out List<FunctionCallResponseItem> calls)
		{
			calls = new List<FunctionCallResponseItem>();

			if (response?.OutputItems == null)
			{
				return false;
			}

			foreach (var item in response.OutputItems)
			{
				var call = item as FunctionCallResponseItem;
				if (call != null)
				{
					calls.Add(call);
				}
			}

			return calls.Count > 0;
		}

		/// <summary>
		/// Never throws: bad argument JSON, a failed reference lookup or any other exception
		/// becomes text that the model reads as the tool output. The topic defaults to "index" when
		/// arguments are missing or have no string topic. Arguments are parsed before the name
		/// check, so invalid JSON for an unknown tool still reports a tool failure.
		/// </summary>
		private static string ExecuteFunction(FunctionCallResponseItem call)
		{
			try
			{
				if (call == null)
				{
					return string.Empty;
				}

				var argsJson = GetArgsJson(call) ?? string.Empty;
				var topic = "index";
				if (!string.IsNullOrWhiteSpace(argsJson))
				{
					using var argumentsDocument = JsonDocument.Parse(argsJson);
					if (argumentsDocument.RootElement.TryGetProperty("topic", out var topicElement)
						&& topicElement.ValueKind == JsonValueKind.String)
					{
						topic = topicElement.GetString();
					}
				}

				if (string.Equals(call.FunctionName, "get_template_reference", StringComparison.OrdinalIgnoreCase))
				{
					return StoryboardTemplateReferenceProvider.GetReference(topic);
				}

				return "Unknown storyboard template tool: " + call.FunctionName;
			}
			catch (Exception ex)
			{
				return "Template reference tool failed: " + ex.Message;
			}
		}

		/// <summary>
		/// Declares the single tool the model may call. Strict mode, with a required string topic
		/// and no extra properties, constrains the arguments that ExecuteFunction parses.
		/// </summary>
		private static IReadOnlyList<ResponseTool> BuildTools()
		{
			return new List<ResponseTool>
			{
				ResponseTool.CreateFunctionTool(
					"get_template_reference",
					"Returns Impression storyboard template reference material, including BCF player usage, navigation, editor controls, and examples.",
					BinaryData.FromString("{\n  \"type\": \"object\",\n  \"properties\": {\n    \"topic\": {\n      \"type\": \"string\",\n      \"description\": \"Reference topic to retrieve. Use 'index' to list topics.\"\n    }\n  },\n  \"required\": [\"topic\"],\n  \"additionalProperties\": false\n}"), strictModeEnabled: true)
			};
		}

		/// <summary>
		/// Reads the arguments through reflection, taking the first of Arguments, FunctionArguments
		/// or Args present on the runtime type. A string is returned as it is, BinaryData's
		/// ToString yields its UTF-8 text, and anything else uses its own ToString. Any failure
		/// returns null, which makes ExecuteFunction fall back to the index topic.
		/// </summary>
		private static string? GetArgsJson(FunctionCallResponseItem call)
		{
			if (call == null)
			{
				return null;
			}

			var type = call.GetType();
			var prop = type.GetProperty("Arguments")
					?? type.GetProperty("FunctionArguments")
					?? type.GetProperty("Args");

			if (prop == null)
			{
				return null;
			}

			var value = prop.GetValue(call);
			if (value == null)
			{
				return null;
			}

			try
			{
				if (value is string s)
				{
					return s;
				}

				var vType = value.GetType();
				if (vType.FullName == "System.BinaryData" || vType.Name == "BinaryData")
				{
					var toString = vType.GetMethod("ToString", Type.EmptyTypes);
					if (toString != null)
					{
						return (string?)toString.Invoke(value, null);
					}
				}

				return value.ToString();
			}
			catch
			{
				return null;
			}
		}

		/// <summary>
		/// Looks up the call id through reflection, checking CallId, ToolCallId, FunctionCallId and
		/// then Id. The first property that exists decides: if its value is not a non-empty string,
		/// the result is null and the later names are not tried. A null id makes RunToolLoopAsync
		/// skip the call.
		/// </summary>
		private static string? GetFunctionCallId(FunctionCallResponseItem call)
		{
			if (call == null)
			{
				return null;
			}

			var type = call.GetType();
			var prop = type.GetProperty("CallId")
					?? type.GetProperty("ToolCallId")
					?? type.GetProperty("FunctionCallId")
					?? type.GetProperty("Id");

			if (prop != null && prop.GetValue(call) is string id && !string.IsNullOrEmpty(id))
			{
				return id;
			}

			return null;
		}

		/// <summary>
		/// Scans output items in order and returns the first non-empty text part of the first
		/// message that has one; text in later parts or messages is not included. Returns null when
		/// there is no message text, which GenerateAsync turns into an empty string.
		/// </summary>
		private static string? ExtractAssistantText(OpenAIResponse response)
		{
			if (response?.OutputItems == null)
			{
				return null;
			}

			foreach (var item in response.OutputItems)
			{
				if (item is MessageResponseItem message && message.Content != null)
				{
					foreach (var part in message.Content)
					{
						var text = part?.Text;
						if (!string.IsNullOrEmpty(text))
						{
							return text;
						}
					}
				}
			}

			return null;
		}
	}
}
