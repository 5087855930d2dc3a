/*
 * Checks the lesson JSON the model returns and supplies the helpers a Responses-based lesson
 * service uses around each request. ValidateContainerMapHierarchy indexes storyboards by sbid and
 * the lesson maps by parent sbid. It then checks each storyboard against the child rules of its
 * layout and returns error text the model can act on. Request setup rebuilds the full instruction
 * text and the function-tool list on every call, and the continuity helpers keep a previous
 * response id only while the model and lesson identifier stay the same. Other helpers read
 * assistant text and call ids from SDK response objects, find storyboards, layouts and audio
 * assets named in tool calls, open the reference session, route progress messages and turn
 * character budgets into token limits.
 */
using Impression.Components;
using Impression.Persistence;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using OpenAI;
using OpenAI.Files;
using OpenAI.Images;
using OpenAI.Responses;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

namespace ImpressionScribe.AI.OpenAI;

	public sealed partial class LessonResponsesService
	{
        #region --AI Response Validation and Processing --

        /// <summary>
        /// Returns true with empty errors when the storyboards fit the child rules, or when there
        /// is nothing to check. Otherwise it returns false and puts one problem per line under a
        /// header line. Each storyboard is checked in three steps: children present where the type
        /// forbids them, children missing where the type requires them, and finally each child's
        /// type or category against the layout's childTypes list.
        /// </summary>
        private bool ValidateContainerMapHierarchy(JToken normalizedLessonToken, out string errors)
        {
            errors = string.Empty;

            // With no eligible layouts there are no rules to apply, so the lesson passes
            // unchecked.
            var eligibleLayouts = GetBaseLessonEligibleLayouts();
            if (eligibleLayouts.Count == 0)
            {
                return true;
            }

            // Eligible layouts must have distinct, non-null sbType values after trimming and
            // ignoring case; a duplicate or null makes ToDictionary throw rather than return
            // false.
            var layoutsByType = eligibleLayouts
                .ToDictionary(l => l.sbType.Trim(), l => l, StringComparer.OrdinalIgnoreCase);

            // A token that is not a JObject, or that has no storyboards array, gives an empty
            // lookup, and the lesson then passes.
            var storyboardLookup = BuildStoryboardLookup(normalizedLessonToken as JObject);
            if (storyboardLookup.Count == 0)
            {
                return true;
            }

            // Parent sbid to child sbid lists. BuildMapChildren itself looks for a maps array
            // beneath the token it receives and gives an empty dictionary when there is none.
            var mapChildren = BuildMapChildren((normalizedLessonToken as JObject)?["maps"]);

            var problems = new List<string>();

            foreach (var entry in storyboardLookup)
            {
                var sbid = entry.Key;
                var storyboard = entry.Value;

                var sbType = ((string)storyboard["type"] ?? string.Empty).Trim();
                var category = ((string)storyboard["category"] ?? string.Empty).Trim();

                // A type with no matching layout leaves layout null; GetRequirement still receives
                // the type and category and decides the requirement from them.
                layoutsByType.TryGetValue(sbType, out var layout);
                var requirement = ChildStoryboardRules.GetRequirement(sbType, layout, category);

                // A storyboard that never appears as a map item with children gets childCount 0.
                // That is how "no children" is detected for the Required check below.
                mapChildren.TryGetValue(sbid, out var actualChildren);
                var childCount = actualChildren?.Count ?? 0;

                var title = ((string)storyboard["title"] ?? "(untitled)").Trim();
                var identifier = ((string)storyboard["identifier"] ?? "(no identifier)").Trim();

                // A leaf type may not have child storyboards hanging off it.
                if (childCount > 0 && requirement == ChildRequirement.Forbidden)
                {
                    problems.Add($"Storyboard '{title}' ({identifier}) has child storyboards in the map, but its type '{sbType}' has none (childStoryboards: none). Make it a leaf: if its children form one path, put them under a built-in container instead; otherwise move them up beside it.");
                    // Once a storyboard is reported for forbidden children, its children are not
                    // also checked by type, so each storyboard yields at most one problem from the
                    // first two checks.
                    continue;
                }

                // A required child set must exist. For a "container" type, the actual
                // fix is almost always a type problem rather than a missing child.
                if (childCount == 0 && requirement == ChildRequirement.Required)
                {
                    // The built-in "container" type gets its own message. It steers the model
                    // toward retyping a lone page instead of inventing children to satisfy the
                    // rule.
                    if (IsBuiltInContainerType(sbType))
                    {
                        problems.Add($"Storyboard '{title}' ({identifier}) has type 'container' but no child storyboards. A container is a branch that holds several storyboards. If '{title}' is one page or activity, change its type to the matching type from the storyboard type list and set its category to match; do not add children to keep it a container.");
                    }
                    else
                    {
                        // DescribeAllowedChildren receives the layout and the " of: " prefix and
                        // returns text that is placed straight after "requires child storyboards".
                        problems.Add($"Storyboard '{title}' ({identifier}) has type '{sbType}', which requires child storyboards{ChildStoryboardRules.DescribeAllowedChildren(layout, " of: ")}. Add them beneath it in the map, or choose a different type.");
                    }
                    continue;
                }

                var allowedChildTypes = layout?.childTypes;
                // Without children, or without a childTypes list on the layout, there is nothing
                // to match, so the storyboard counts as valid.
                if (childCount == 0 || allowedChildTypes == null || allowedChildTypes.Count == 0)
                {
                    continue;
                }

                foreach (var childSbid in actualChildren)
                {
                    // A child sbid in the map with no matching storyboard entry is skipped here
                    // rather than reported.
                    if (!storyboardLookup.TryGetValue(childSbid, out var childStoryboard))
                    {
                        continue;
                    }

                    var childType = ((string)childStoryboard["type"] ?? string.Empty).Trim();
                    var childCategory = ((string)childStoryboard["category"] ?? string.Empty).Trim();
                    // When the child's type has a layout with a category, that layout category
                    // replaces the category written in the child JSON. The type's own category
                    // therefore decides the match, not the model's label.
                    if (layoutsByType.TryGetValue(childType, out var childLayout) &&
                        !string.IsNullOrWhiteSpace(childLayout.category))
                    {
                        childCategory = childLayout.category.Trim();
                    }

                    // A child passes if any allowed entry equals either its type or its category,
                    // ignoring case. For example, with childTypes ["page"], a child of type "quiz"
                    // whose layout category is "question" matches neither and is reported.
                    var isAllowed = allowedChildTypes.Any(allowed =>
                        string.Equals(allowed, childType, StringComparison.OrdinalIgnoreCase) ||
                        string.Equals(allowed, childCategory, StringComparison.OrdinalIgnoreCase));

                    if (!isAllowed)
                    {
                        var childTitle = ((string)childStoryboard["title"] ?? "(untitled)").Trim();
                        var childIdentifier = ((string)childStoryboard["identifier"] ?? "(no identifier)").Trim();
                        problems.Add($"Storyboard '{title}' ({identifier}) has type '{sbType}', whose child storyboards must be: {string.Join(", ", allowedChildTypes)}. Its child '{childTitle}' ({childIdentifier}) is type '{childType}' (category '{childCategory}'). Change that child's type, or move it out from under '{title}'.");
                    }
                }
            }

            if (problems.Count == 0)
            {
                return true;
            }

            // The header line comes first, then one line per problem in storyboard lookup order.
            errors = "The lesson map does not follow the storyboard types' childStoryboards rules.\n" + string.Join("\n", problems);
            return false;
        }

        /// <summary>
        /// Indexes storyboards by trimmed sbid, ignoring case. Blank sbids are skipped and, for a
        /// duplicated sbid, the first storyboard wins, so later copies are never validated.
        /// </summary>
        private static Dictionary<string, JObject> BuildStoryboardLookup(JObject root)
        {
            var result = new Dictionary<string, JObject>(StringComparer.OrdinalIgnoreCase);
            if (root?["storyboards"] is not JArray storyboards)
            {
                return result;
            }

            foreach (var sb in storyboards.OfType<JObject>())
            {
                var sbid = ((string)sb["sbid"] ?? string.Empty).Trim();
                if (!string.IsNullOrWhiteSpace(sbid) && !result.ContainsKey(sbid))
                {
                    result.Add(sbid, sb);
                }
            }

            return result;
        }

        /// <summary>
        /// Same walk as BuildMapChildren but records only counts. A count includes every entry of a
        /// children array, even non-objects or entries with a blank sbid, which BuildMapChildren
        /// would drop.
        /// </summary>
        private static Dictionary<string, int> BuildMapChildCounts(JToken mapsToken)
        {
            var result = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            if (mapsToken?["maps"] is not JArray maps)
            {
                return result;
            }

            foreach (var map in maps.OfType<JObject>())
            {
                // Items without an items array are passed as null, which CollectMapChildCounts
                // treats as nothing to collect.
                CollectMapChildCounts(map["items"] as JArray, result);
            }

            return result;
        }

        /// <summary>
        /// Builds parent sbid to child sbid lists across every map in a maps array found under the
        /// given token, ignoring case in keys.
        /// </summary>
        private static Dictionary<string, List<string>> BuildMapChildren(JToken mapsToken)
        {
            var result = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
            if (mapsToken?["maps"] is not JArray maps)
            {
                return result;
            }

            foreach (var map in maps.OfType<JObject>())
            {
                CollectMapChildren(map["items"] as JArray, result);
            }

            return result;
        }

        /// <summary>
        /// Walks a map item tree depth-first. Each item with a sbid records its direct children's
        /// sbids, and the walk then recurses into those children so nested parents are recorded as
        /// well.
        /// </summary>
        private static void CollectMapChildren(JArray items, Dictionary<string, List<string>> result)
        {
            if (items == null)
            {
                return;
            }

            foreach (var item in items.OfType<JObject>())
            {
                var sbid = ((string)item["sbid"] ?? string.Empty).Trim();
                var children = item["children"] as JArray;

                if (!string.IsNullOrWhiteSpace(sbid))
                {
                    // Only object children with a non-blank trimmed sbid are kept, so ["A", "", "
                    // B "] yields [A, B].
                    var actual = (children ?? new JArray())
                        .OfType<JObject>()
                        .Select(child => ((string)child["sbid"] ?? string.Empty).Trim())
                        .Where(childSbid => childSbid.Length > 0)
                        .ToList();

                    // A sbid that appears in more than one map keeps the longest child list. For
                    // example, an item with 2 children in one map and 3 in another ends with the
                    // 3-child list; an earlier list of equal length is kept.
                    if (!result.TryGetValue(sbid, out var existing) || actual.Count > existing.Count)
                    {
                        result[sbid] = actual;
                    }
                }

                // Recursion runs even when the item has no sbid, so children under an unnamed item
                // are still collected; a null children array ends that branch.
                CollectMapChildren(children, result);
            }
        }

        private static void CollectMapChildCounts(JArray items, Dictionary<string, int> result)
        {
            if (items == null)
            {
                return;
            }

            foreach (var item in items.OfType<JObject>())
            {
                var sbid = ((string)item["sbid"] ?? string.Empty).Trim();
                var childrenToken = item["children"] as JArray;
                var actualChildCount = childrenToken?.Count ?? 0;

                if (!string.IsNullOrWhiteSpace(sbid))
                {
                    // A missing key leaves existing at 0, so a first sighting is stored only when
                    // it has at least one child; the maximum count across sightings is kept.
                    result.TryGetValue(sbid, out var existing);
                    if (actualChildCount > existing)
                    {
                        result[sbid] = actualChildCount;
                    }
                }

                CollectMapChildCounts(childrenToken, result);
            }
        }

        /// <summary>
        /// Matches only the literal type "container", after trimming and ignoring case; null counts
        /// as not a container.
        /// </summary>
        private static bool IsBuiltInContainerType(string sbType)
        {
            return string.Equals((sbType ?? string.Empty).Trim(), "container", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// A layout is a container if its type is the built-in "container" or its category is
        /// "container"; a null layout is not.
        /// </summary>
        private static bool IsContainerLayout(LayoutSummary layout)
        {
            return layout != null &&
                   (IsBuiltInContainerLayout(layout) ||
                    string.Equals((layout.category ?? string.Empty).Trim(), "container", StringComparison.OrdinalIgnoreCase));
        }

        private static bool IsBuiltInContainerLayout(LayoutSummary layout)
        {
            return layout != null && IsBuiltInContainerType(layout.sbType);
        }

        /// <summary>
        /// A layout counts as a menu when either its type or its category is "menu", ignoring case
        /// and surrounding spaces.
        /// </summary>
        private static bool IsMenuLayout(LayoutSummary layout)
        {
            return layout != null &&
                   (string.Equals((layout.sbType ?? string.Empty).Trim(), "menu", StringComparison.OrdinalIgnoreCase) ||
                    string.Equals((layout.category ?? string.Empty).Trim(), "menu", StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// A null layout gives an empty string. The built-in container without a description gets
        /// fixed default text; any other description is collapsed to single-line text.
        /// </summary>
        private static string GetBaseLessonLayoutDescription(LayoutSummary layout)
        {
            if (layout == null)
            {
                return string.Empty;
            }

            if (IsBuiltInContainerLayout(layout) && string.IsNullOrWhiteSpace(layout.description))
            {
                return "The default container for branching and organization.";
            }

            return NormalizePromptText(layout.description);
        }

        /// <summary>
        /// Collapses every run of whitespace, newlines included, into one space, so "Intro\n
        /// page" becomes "Intro page"; null or blank input gives an empty string.
        /// </summary>
        private static string NormalizePromptText(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                return string.Empty;
            }

            return Regex.Replace(value.Trim(), @"\s+", " ");
        }

        /// <summary>
        /// Blank, placeholder-rich base storyboard template.
        /// </summary>
        private string BuildBaseStoryboardTemplateJson()
        {
            // Starts from a serialized Storyboard so the template carries that object's other
            // fields as ToJsonString emits them; the assignments below then force the key fields
            // to placeholders.
            var template = JObject.Parse(new Storyboard
            {
                Title = "{enter title here}",
                Identifier = "{enter identifier here}",
                SBType = "{enter type here}",
                ShortID = -1,
                Classification = string.Empty,
                Category = StoryboardCategories.Unknown
            }.ToJsonString(false, Newtonsoft.Json.Formatting.None));

            // These assignments replace any same-named keys from serialization. For example,
            // shortid becomes a placeholder string instead of the -1 set above, so every key field
            // reads as text to fill in.
            template["sbid"] = "{enter sbid here}";
            template["identifier"] = "{enter identifier here}";
            template["type"] = "{enter type here}";
            template["shortid"] = "{enter shortid here}";
            template["category"] = "{enter category here}";
            template["title"] = "{enter title here}";
            return template.ToString(Newtonsoft.Json.Formatting.Indented);
        }

        #endregion

        #region --AI Helpers --

		/// <summary>
		/// Get text from a message
		/// </summary>
		/// <param name="response"></param>
		/// <returns></returns>
		private static string ExtractAssistantText(OpenAIResponse response)
		{
			// A null response, no output items and no text parts all give null rather than an
			// empty string, so callers can test for null alone.
			if (response == null)
			{
				return null;
			}

			if (response.OutputItems == null)
			{
				return null;
			}

			List<string> texts = null;
			// Only message items contribute text; other output items such as function calls are
			// skipped.
			foreach (ResponseItem item in response.OutputItems)
			{
				if (item is not MessageResponseItem msg)
				{
					continue;
				}

				if (msg.Content == null)
				{
					continue;
				}

				foreach (ResponseContentPart part in msg.Content)
				{
					if (part is null)
					{
						continue;
					}

					// Null and empty text parts are skipped, so the list is created only once some
					// real text is found.
					if (string.IsNullOrEmpty(part.Text))
					{
						continue;
					}

					texts ??= new List<string>();
					texts.Add(part.Text);
				}
			}

			if (texts == null || texts.Count == 0)
			{
				return null;
			}

			// Parts are joined in output order with no separator, so the text pieces of one
			// message form a single string again.
			return string.Join(string.Empty, texts);
		}

        /// <summary>
		/// Response call id, but defensive across SDK versions
		/// </summary>
		/// <param name="call"></param>
		/// <returns></returns>
		private static string GetFunctionCallId(FunctionCallResponseItem call)
		{
			if (call == null)
			{
				return null;
			}

            // Prefer a strongly-typed CallId if it exists
            var type = call.GetType();
            // Tries the property names in this order and uses the first that exists on the runtime
            // type, even if its value later proves empty.
            var prop =
                type.GetProperty("CallId") ??
                type.GetProperty("ToolCallId") ??
                type.GetProperty("FunctionCallId") ??
                type.GetProperty("Id");

            // A property that is not a string, or holds null or an empty string, makes the method
            // return null.
            var value = prop?.GetValue(call) as string;

            if (!string.IsNullOrEmpty(value))
            {
                return value;
            }

            return null;
        }

        /// <summary>
        /// Make a continuity key for saving Response data
        /// </summary>
        /// <param name="model"></param>
        /// <param name="lessonId"></param>
        /// <returns></returns>
        private static string MakeContinuityKey(string model, string lessonId)
		{
			// Null parts become empty, so model "m1" with lesson "L7" gives "m1:L7" and a missing
			// lesson id gives "m1:".
			return (model ?? "").Trim() + ":" + (lessonId ?? "").Trim();
		}

		/// <summary>
		/// Reset the continuity for this Responses chain (used for save history).
		/// !!! Do not break the chain unless a rewrite is requested !!!
		/// </summary>
		/// <param name="reason">A reason for starting a new thread (for display)</param>
		private void ResetContinuity(string reason = null)
		{
			// Clearing both fields means the next BeginContinuityScope sees no stored key, stores
			// a new one and starts with no previous response id.
			_previousResponseId = null;
			_continuityKey = null;
		}

		/// <summary>
		/// Make sure previous history is valid for this lesson and model
		/// </summary>
		/// <param name="model"></param>
		private void BeginContinuityScope(string model)
		{
			// With no current lesson the id is empty, so every lesson-less request under one model
			// shares the key "model:".
			var lessonId = StateData.Lesson?.Identifier ?? "";
			var key = MakeContinuityKey(model, lessonId);

			// Keys are compared exactly, with case counting. Switching either the model or the
			// lesson drops the stored previous response id, so a new chain starts; an unchanged
			// key keeps it.
			if (!string.Equals(_continuityKey, key, StringComparison.Ordinal))
			{
				_previousResponseId = null;
				_continuityKey = key;
			}

		}

        private Impression.Persistence.AssetData GetExistingAudioSequencerAsset(string storyboardId)
        {
            // Looks in the tool working lesson first, then in the current lesson. An exception
            // from the indexer leaves storyboard null instead of failing the call.
            Storyboard storyboard = null;
            if (!String.IsNullOrWhiteSpace(storyboardId))
            {
                try { storyboard = _toolWorkingLesson?.Storyboards[storyboardId] ?? StateData.Lesson?.Storyboards[storyboardId]; }
                catch { storyboard = null; }
            }

            // Falls back to the currently selected storyboard when no id was given or the id names
            // that storyboard, ignoring case.
            if (storyboard == null &&
                StateData.Storyboard != null &&
                (String.IsNullOrWhiteSpace(storyboardId) ||
                 String.Equals(StateData.Storyboard.SBID, storyboardId, StringComparison.OrdinalIgnoreCase)))
            {
                storyboard = StateData.Storyboard;
            }

            if (storyboard == null)
            {
                return null;
            }

            // The first layout whose sbType matches the storyboard's type, ignoring case, decides
            // which property holds the media file.
            var layout = _layoutSummaries?.FirstOrDefault(candidate =>
                String.Equals(candidate.sbType, storyboard.SBType, StringComparison.OrdinalIgnoreCase));
            var propertyName = layout?.children?.mediaFilePropertyName;
            if (String.IsNullOrWhiteSpace(propertyName))
            {
                // Layouts that name no media property use "AudioFile".
                propertyName = "AudioFile";
            }

            return storyboard.Properties?.GetAsset(propertyName, null);
        }
        #endregion

        #region --AI Tool Integration --

        /// <summary>
        /// All instructions, each time, to support context changes in different threads
        /// </summary>
        /// <returns></returns>
        private string BuildInstructionsForThisRequest(bool includeReferences = false)
        {
            // Rebuilt on every call, so the instructions reflect the current system prompt and the
            // includeReferences choice rather than text cached from an earlier turn.
            var sb = new StringBuilder();

            // The guidelines the author wrote for this call. Placed first so the tool
            // itinerary below extends them rather than buried under it.
            if (!String.IsNullOrWhiteSpace(_systemPrompt))
            {
                sb.AppendLine(_systemPrompt);
            }

            // Steps 1 to 4 say the layouts, common layout and question and canvas data are already
            // in the request, so the tools are only fallbacks when something is missing.
            sb.AppendLine(@"
TOOL ITINERARY (follow in order):
1) The layouts of the storyboard types in the Base lesson are provided in the request. Call get_storyboard_layout_info(sbType) only for a type whose layout is missing.
2) The common layout is provided in the request. Integrate common properties where appropriate (especially Warnings/Cautions/Notes if available).
3) The question and canvas information the lesson needs is provided in the request. Call get_question_specific_info() or get_canvas_layout_info() only if it is missing.
4) Call get_storyboard_layout_info('*') only if you need the full list of storyboard types.
");

            // The information a question needs has to come from somewhere, and calling
            // a tool to fetch it cost a whole round trip per question. It is cheaper to
            // send it with the request, whatever the request.
            sb.AppendLine(QuestionSpecificInfoProvider.GetGenerationGuidance());

            // Step 6 changes with includeReferences: with references the model must use
            // search_references and record_sources; without them it may use general knowledge but
            // must not cite.
            if (includeReferences)
            {
                sb.AppendLine("6) For facts, call search_references(query) to look them up in the lesson's reference documents (see REFERENCES in the request), and record the passages each storyboard relied on with record_sources. Never invent facts, values or procedures.");
            }
            else
            {
                sb.AppendLine("6) If you need facts, use general knowledge; do not invent citations.");
            }

            // Steps 7 to 9 are always sent, whatever the request, and their wording matches the
            // update_storyboard, get_audio_sequencer_timing and canvas tools built in BuildTools.
            sb.AppendLine("7) When modifying an existing lesson, do NOT return the full lesson JSON. Use update_storyboard(storyboardJson) once for each storyboard you want to change. Do not change the structure of the lesson.");
            sb.AppendLine("8) For every storyboard whose layout reports children.hasAudioSequencer=true, write the complete fallback narration script, then call get_audio_sequencer_timing(storyboardId, audioScript) before update_storyboard.");
            sb.AppendLine("   If that storyboard already has a readable VTT, the tool returns its existing audioAsset and exact VTT. If it has usable audio but no valid VTT, the tool preserves and transcribes that audio. Only when there is no usable audio does it generate the MP3/VTT pair from audioScript. Put the returned audioAsset in storyboard.properties using children.mediaFilePropertyName, and use the returned VTT cue times for action timing. Never estimate spoken-word timing.");
            sb.AppendLine("   For every AudioSequencer, TimeSequencer, or VideoSequencer presentation, follow the presentation-composition and sequenced-graphics requirements returned in get_storyboard_layout_info(). Inventory all exact children.items kinds, use the broadest meaningful variety, and do not rely almost entirely on text entries.");
            sb.AppendLine("   Every presentation sequencer action child must include JSON props.Position as { type: 'int', value: <nonnegative integer> }; this becomes intProp in persistence/XML. Position is an absolute time in milliseconds and is required even though the sequencer control supplies it rather than repeating it in each children.items property list. Never encode Position as a string property or numeric string.");
            sb.AppendLine("   Stage enough actions to support the complete presentation from beginning through end. Do not collapse a multi-beat narration into a token handful of actions, and do not impose an arbitrary item cap. At most the first action should normally be at Position=0; reuse a Position only for intentionally simultaneous actions.");
            sb.AppendLine("   Graphics are mandatory when the layout exposes a graphic-bearing kind: use at least two distinct sequenced graphics in a normal multi-beat presentation, or at least one in a genuinely single-beat presentation. Use applicable swap, replace, remove, burst, effect, highlight, and other exposed action kinds with valid targets.");
            sb.AppendLine("   For every TextField property reported with textFormat='html', emit a useful HTML fragment in its stringProp value; use paragraphs, lists, strong and em where they improve structure or emphasis. Never use heading tags (h1-h6) in rich text: for a heading line write <p><strong>Heading</strong></p>. For textFormat='plainText', do not emit HTML tags.");
            sb.AppendLine("   Learner-facing text teaches the subject itself. Do not refer to the reference documents: no page, figure, table or section numbers, no citations or source notes, and no remarks about what a document does or does not say. State the information directly.");
            sb.AppendLine("   For every Selector property, encode the selected option as { \"type\": \"string\", \"value\": \"<selected allowedValue>\" }. The option belongs in value, never in type.");
            sb.AppendLine("   For a non-canvas Graphic property reported with supportsAssetDimensions=true, the asset media object may include integer width and height as intended final pixel bounds. Width and height are independent, and zero is valid for an unspecified dimension, so one may be zero when only the other constraint is meaningful. Use positive values when meaningful bounds are known; do not invent arbitrary sizes or add these fields when the capability flag is absent.");
            sb.AppendLine("   For a graphic in ce.type='canvasElement', rectProp Dimensions is authoritative for size and placement; do not substitute asset media width/height for the canvas rect.");
            sb.AppendLine("9) When a storyboard layout reports useCanvas='true', call get_canvas_layout_info() before creating or updating that storyboard.");
            sb.AppendLine("   Create the visual canvasElement children and the AudioSequencer action children as separate entries in storyboard.children.children.");
            sb.AppendLine("   Every canvasElement must have useful Dimensions. Non-line width and height must both be greater than zero; line shapes must use two distinct endpoints. Never emit an all-zero or zero-size canvas rect.");
            sb.AppendLine("   Every sequencer property whose layout propertyType is ceProp must use { \"type\": \"ceRef\", \"value\": { \"targetId\": \"<exact canvas element ce.id>\", \"targetType\": \"canvasElement\" } }. This applies to element, target, and replaceTarget fields. Never use a storyboard sbid as targetId.");
            sb.AppendLine("   Canvas presentations must include meaningful DisplayType='graphic' canvas elements: at least two in a normal multi-beat presentation, or at least one in a genuinely single-beat presentation. For canvas Audio Sequencers, reveal, affect, and remove canvas elements at absolute VTT-derived Position times; use the broadest meaningful variety of the exposed action kinds and do not place every action at Position=0.");
            // CanvasBackgroundTool.Guidance is indented like the other continuation lines so it
            // reads as part of step 9.
            sb.AppendLine("   " + CanvasBackgroundTool.Guidance);
            sb.AppendLine("   Before finalizing canvas text layout, call measure_canvas_text with the exact planned canvas text element JSON, including Text, IsHtml, font properties and Dimensions.width. Use requiredHeight for its Dimensions.height. Size background shapes to contain that measured text plus the intended top/bottom padding, and place following elements below text.top + requiredHeight + the desired gap. Remeasure after changing the text, font or width. The tool measures only; no final automatic resizing is performed.");
            // LessonMediaSettings.PolygonRule is inserted as another step 9 continuation line.
            sb.AppendLine("   " + LessonMediaSettings.PolygonRule);
            sb.AppendLine("   Canvas line/arrow rule: for ShapeType=line, Dimensions is endpoint storage, not a bounding rectangle: left=X1, top=Y1, width=X2, height=Y2. Use ArrowEnds=End for a normal arrow pointing from X1/Y1 to X2/Y2. Example horizontal arrow from (120,360) to (860,360): Dimensions left=120 top=360 width=860 height=360. Do not set height to Y2-Y1 for line elements.");
            sb.AppendLine("   Canvas shape styling rule: use DisplayType=shape for shapes. ShapeType can be rectangle, circle, polygon, or line; for rectangles only, intProp CornerRadius rounds corners. Leave stroke color and stroke width at their defaults on every shape: do not set UseCustomColor, CustomColor, UseCustomWidth or CustomWidth unless the author explicitly asks for them. Each canvas action draws its shapes in its own style in the runtime (a hotspot, a drag item and a drop target each look different), so a shape that carries an action (ActionType) gets no custom styling at all. A custom fill (boolProp UseCustomFill=true with colorProp CustomFillColor in ARGB hex such as #FFE8F3F8) is only for decorative shapes, such as a panel or card behind text.");

            return sb.ToString();
        }

        // Create the Tools for the request
        private static (List<ResponseTool> Tools, ResponseTool StructuredOutput) BuildTools()
        {
            // The tools use strict mode, which needs every listed property in required and
            // additionalProperties set to false; these schemas follow that form.
            var getStoryboardLayoutInfoToolParameters = BinaryData.FromString(@"
{
  ""type"": ""object"",
  ""properties"": {
    ""sbType"": { ""type"": ""string"", ""description"": ""Storyboard type (sbType), or '*' for list of storyboard types."" }
  },
  ""required"": [""sbType""],
  ""additionalProperties"": false
}");

            // An empty-object schema, shared by every tool here that takes no arguments.
            var getCommonLayoutInfoToolParameters = BinaryData.FromString(@"{ ""type"": ""object"", ""properties"": {}, ""additionalProperties"": false }");

            // Both fields are required under strict mode, so the model sends an audioScript even
            // when an existing VTT will be returned.
            var getAudioSequencerTimingToolParameters = BinaryData.FromString(@"
{
  ""type"": ""object"",
  ""properties"": {
    ""storyboardId"": { ""type"": ""string"", ""description"": ""The sbid of the Audio Sequencer storyboard whose existing VTT should be reused when available."" },
    ""audioScript"": { ""type"": ""string"", ""description"": ""Fallback narration script used only when the storyboard has no readable existing VTT."" }
  },
  ""required"": [""storyboardId"", ""audioScript""],
  ""additionalProperties"": false
}");

            var updateStoryboardToolParameters = BinaryData.FromString(@"
{
  ""type"": ""object"",
  ""properties"": {
    ""storyboardJson"": { ""type"": ""string"", ""description"": ""The full storyboard JSON object to replace an existing storyboard in the current lesson."" }
  },
  ""required"": [""storyboardJson""],
  ""additionalProperties"": false
}");

            // The tool names here must match the names used in the instruction text from
            // BuildInstructionsForThisRequest, since the model is told to call them by name.
            var tools = new List<ResponseTool>
            {
                ResponseTool.CreateFunctionTool(
                    functionName: "get_storyboard_layout_info",
                    functionDescription: "Returns layout metadata for a given sbType. TextField properties include textFormat='html' or textFormat='plainText'; emit HTML fragments only for html fields. Pass '*' ONLY to get the list of available sbTypes.",
                    functionParameters: getStoryboardLayoutInfoToolParameters,
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    functionName: "get_common_layout_info",
                    functionDescription: "Returns CommonLayoutSummary (JSON) of global storyboard layout fields.",
                    functionParameters: getCommonLayoutInfoToolParameters,
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    functionName: "get_canvas_layout_info",
                    functionDescription: "Returns canvas dimensions, canvasElement construction rules, and available canvas action schemas. Call this before generating any storyboard whose layout reports useCanvas='true'.",
                    functionParameters: getCommonLayoutInfoToolParameters,
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    functionName: "get_question_specific_info",
                    functionDescription: "Returns writable question-only properties and exact dependency rules for remediation and feedback. Call this for every question storyboard. RemediationType supports the canonical generated values 'extended messages;', 'storyboard range;', and 'extended messages;storyboard range;'.",
                    functionParameters: getCommonLayoutInfoToolParameters,
                    strictModeEnabled: true),

                ResponseTool.CreateFunctionTool(
                    functionName: "update_storyboard",
                    functionDescription: "Validates and replaces an existing storyboard in the current lesson. The storyboard sbid must already exist in the lesson. Returns JSON with ok=true on success or ok=false plus parse/validation errors on failure.",
                    functionParameters: updateStoryboardToolParameters,
                    strictModeEnabled: true)
            };

            // Built on its own so the same instance can be both added to the list and returned as
            // the tuple's second item.
            var audioSequencerTimingTool = ResponseTool.CreateFunctionTool(
                    functionName: "get_audio_sequencer_timing",
                    functionDescription: "Returns an existing VTT when available; otherwise transcribes the target storyboard's current audio without replacing it. Generates a new MP3 narration and VTT only when no usable audio exists.",
                    functionParameters: getAudioSequencerTimingToolParameters,
                    strictModeEnabled: true);

			tools.Add(audioSequencerTimingTool);

            // Tools from other classes are added last, after the audio sequencer timing tool.
            tools.Add(CanvasBackgroundTool.CreateTool());
            tools.Add(CanvasTextMeasurementTool.CreateTool());
            tools.Add(SimulationAuthoringReference.CreateTool());

            // The second item is the same tool object already in the list, not a separate
            // structured-output schema.
            return (tools, audioSequencerTimingTool);
        }
        #endregion

        #region --AI Tool Tracking --

        /// <summary>
        /// Start a new reference session, unavailable lessons just work without references.
        /// </summary>
        /// <param name="userInput"></param>
        /// <param name="consultOnly"></param>
        /// <param name="token"></param>
        /// <returns></returns>
        private async Task<ReferenceToolSession> StartReferencesAsync(string userInput, bool consultOnly, CancellationToken token)
        {
            try
            {
                // A null lesson id is passed through as it is; StartAsync decides what that means,
                // and a null session means the request runs without references.
                var session = await ReferenceToolSession.StartAsync(StateData.Lesson?.LessonID, token);

                if (session != null)
                {
                    // The request text and consult-only flag are recorded on the session report
                    // only when a session exists.
                    session.Report.Request = userInput;
                    session.Report.ConsultOnly = consultOnly;
                }

                return session;
            }
            catch (OperationCanceledException)
            {
                // Cancellation is rethrown so that stopping the request is not mistaken for a
                // broken reference store.
                throw;
            }
            catch (Exception e)
            {
                // A lesson with a broken reference store should still get its lesson
                ReportLog($"The lesson's references could not be opened, so they are not used for this request: {e.Message}");
                // Any other failure is logged and turned into a null session, so the lesson is
                // still produced without references.
                return null;
            }
        }

        private void ReportLog(string msg)
        {
            // Goes to the log only; if no run callback is set, the message is dropped.
            _reportCurrentRun?.Invoke(msg, ReportTarget.LogOnly);
        }

        private void ReportBusy(string msg)
        {
            // Goes to the busy display only; it is a no-op without a run callback.
            _reportCurrentRun?.Invoke(msg, ReportTarget.BusyOnly);
        }

        private LayoutSummary LayoutOfToolStoryboard(string storyboardId)
        {
            // Returns null for a blank id, an unknown storyboard or a type with no layout. Callers
            // must treat null as "no layout known".
            if (String.IsNullOrWhiteSpace(storyboardId))
            {
                return null;
            }

            Storyboard storyboard;
            // Same lookup order as GetExistingAudioSequencerAsset; an indexer exception is treated
            // as not found.
            try { storyboard = _toolWorkingLesson?.Storyboards[storyboardId] ?? StateData.Lesson?.Storyboards[storyboardId]; }
            catch { storyboard = null; }

            if (storyboard == null)
            {
                return null;
            }

            // Null layouts and null types compare as empty strings, so a storyboard with no type
            // can match a layout with no type.
            return _layoutSummaries?.FirstOrDefault(l =>
                string.Equals(l?.sbType ?? string.Empty, storyboard.SBType ?? string.Empty, StringComparison.OrdinalIgnoreCase));
        }

        private static string ToolNameOf(ResponseTool tool)
        {
            // Reads Name by reflection, public or not, from the tool's runtime type. A tool
            // without such a property, or a null tool, gives null.
            return tool?.GetType().GetProperty("Name",
                System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)?.GetValue(tool) as string;
        }
		#endregion

		#region --AI Logs --

		private void ReportBoth(string msg)
		{
			// Sends one message to both the log and the busy display in a single call.
			_reportCurrentRun?.Invoke(msg, ReportTarget.LogAndBusy);
		}


		#endregion

		#region --Misc Utilities --

		/// <summary>
		/// Look up a task's character budget from its category. Unknown or missing
		/// categories fall back to the "other" budget, and a category the model
		/// invented gets the conservative "unknown" budget rather than failing.
		/// </summary>
		/// <param name="category">The sbType category of the storyboard being generated.</param>
		/// <returns>The size budget, in characters of lesson JSON.</returns>
		private static int GetCategoryCharBudget(string category)
		{
			// A blank or null category is looked up as "unknown".
			if (string.IsNullOrWhiteSpace(category))
			{
				category = "unknown";
			}

			// Any category not found in the table, including "unknown" when that key is absent,
			// uses the "other" budget. CategoryCharBudgets must hold an "other" key or the indexer
			// throws.
			return CategoryCharBudgets.TryGetValue(category.Trim(), out var budget)
				? budget
				: CategoryCharBudgets["other"];
		}

		/// <summary>
		/// Translate a budget of characters of lesson JSON into a max_output_tokens
		/// value, adding headroom for the response envelope and clamping to the acceptable range.
		/// </summary>
		/// <param name="charBudget">Size budget from CategoryCharBudgets, in characters.</param>
		/// <param name="min">Lower bound for tiny tasks.</param>
		/// <param name="max">Upper bound, matching the default budget.</param>
		/// <returns>A token count suitable for the Responses request.</returns>
		private static int CharBudgetToMaxTokens(int charBudget, int min, int max)
		{
			// ~4 characters per token, plus headroom for the response envelope and
			// structured-output overhead that is not part of the lesson JSON itself.
			int tokens = (int)Math.Ceiling(charBudget / 4.0);
			// For example, 8000 characters give 2000 tokens and then 2300; 100 characters give 25
			// and then 325, which a min of 1000 raises to 1000.
			tokens += 300;

			// The floor is applied before the ceiling, so if min is above max the result ends at
			// max.
			if (tokens < min) tokens = min;      // floor for tiny tasks
			if (tokens > max) tokens = max;      // ceiling matching default and response validation expectations

			return tokens;
		}

		/// <summary>
		/// Attempt to extract a {...} block
		/// </summary>
		/// <param name="input"></param>
		/// <returns></returns>
		private static string ExtractJsonBlock(string input)
		{
			// Blank input gives an empty string, never null.
			if (string.IsNullOrWhiteSpace(input))
			{
				return string.Empty;
			}

			// Remove possible markdown code fences and trim down the json
			string output = input.Replace("```json", "").Replace("```", "").Replace("\r", "").Trim();
			// Fences are removed everywhere in the text, not only at the ends, and carriage
			// returns are dropped before the braces are searched.
			int idx = output.IndexOf('{');

			// Only leading text before the first brace is cut; with no brace at all, idx is -1 and
			// the cleaned text is returned unchanged.
			if (idx > 0)
			{
				output = output.Substring(idx).Trim();
			}

			int lastBrace = output.LastIndexOf('}');

			// Trailing text after the last closing brace is cut. For example,
			// "Here:\n{\"a\":1}\nDone" becomes "{\"a\":1}"; the result is not parsed or checked
			// here.
			if (lastBrace >= 0 && lastBrace < output.Length - 1)
			{
				output = output.Substring(0, lastBrace + 1).Trim();
			}

			return output;
		}

		#endregion
	}
