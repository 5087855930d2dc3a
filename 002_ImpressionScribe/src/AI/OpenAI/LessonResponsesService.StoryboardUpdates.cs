/*
 * Tracks, repairs and reports storyboard updates made by the assistant's tools, and builds the
 * base-lesson prompt pieces. Storyboard JSON that arrived schema-invalid or malformed is held in
 * two pending maps. When no retry took its place, that JSON is later passed back through
 * HandleUpdateStoryboardTool. Each storyboard's outcome goes into three sbid sets (updated,
 * partial, failed) plus a warning list, and CheckLessonStructure reads these sets to report boards
 * the run left unfilled. Other methods render the storyboard-type catalog and instructions for
 * base-lesson generation, and check a generated lesson's types and categories against the
 * project's layout summaries.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using hj = global::HtmlAgilityPack.HtmlDocument;
using hs = global::HtmlAgilityPack.HtmlNode;
using Impression.DB;
using Impression.Components;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using Impression.Persistence;
using ImpressionCanvas;

using OAIResponses = global::OpenAI.Responses.ResponseResult;
using OAIResponsesClient = global::OpenAI.Responses.ResponsesClient;

using global::OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed partial class LessonResponsesService
    {
        /// <summary>
        /// Drains both pending maps. Each map is copied and cleared before its loop, so the loop
        /// walks a snapshot and the map can change during handling without breaking enumeration.
        /// Only the values, the raw storyboard JSON, are used, and each is handed on with false as
        /// the second argument.
        /// </summary>
        private void ApplyPendingInvalidStoryboardUpdates()
        {
            if (_pendingInvalidStoryboardJson.Count > 0)
            {
                var pending = _pendingInvalidStoryboardJson.ToList();
                _pendingInvalidStoryboardJson.Clear();
                foreach (KeyValuePair<string, string> item in pending)
                {
                    ReportLog("The assistant did not retry a schema-invalid storyboard update; applying the forgiving parser fallback.");
                    HandleUpdateStoryboardTool(item.Value, false);
                }
            }

            if (_pendingMalformedStoryboardJson.Count > 0)
            {
                var pending = _pendingMalformedStoryboardJson.ToList();
                _pendingMalformedStoryboardJson.Clear();
                foreach (KeyValuePair<string, string> item in pending)
                {
                    ReportLog("The assistant did not retry a malformed storyboard update; applying the title recovery fallback.");
                    HandleUpdateStoryboardTool(item.Value, false);
                }
            }
        }

        /// <summary>
        /// Key that pairs a schema-invalid storyboard with its retry. It is the sbid when present,
        /// otherwise "title:" plus the trimmed title, otherwise a fresh GUID. A GUID key will not
        /// match any earlier key, so an update with neither sbid nor title is not paired with a
        /// retry.
        /// </summary>
        private string GetStoryboardSchemaRetryKey(JObject storyboardObject, string sbid)
        {
            if (!string.IsNullOrWhiteSpace(sbid)) return sbid;

            string title = ((string)storyboardObject?["title"])?.Trim();
            if (!string.IsNullOrWhiteSpace(title)) return "title:" + title;

            return Guid.NewGuid().ToString("D");
        }

        /// <summary>
        /// Builds the same kind of key from raw text that may not parse, using regexes instead of a
        /// JObject. Unlike GetStoryboardSchemaRetryKey it never returns a GUID: with no sbid the
        /// key is "title:" plus a title that is always filled in. For example, {"title":"Intro"}
        /// with no sbid gives "title:Intro".
        /// </summary>
        private string GetStoryboardRetryIdentityFromRaw(string storyboardJson, out string sbid, out string storyboardTitle)
        {
            sbid = null;
            storyboardTitle = null;

            if (!string.IsNullOrWhiteSpace(storyboardJson))
            {
                // Captures the first "sbid" string value anywhere in the text, ignoring case; the
                // capture stops at the first double quote.
                var sbidMatch = Regex.Match(storyboardJson, "\"sbid\"\\s*:\\s*\"(?<sbid>[^\"]+)\"", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                if (sbidMatch.Success)
                {
                    sbid = sbidMatch.Groups["sbid"].Value?.Trim();
                }

                // The title pattern allows backslash escapes, so a title containing \" is captured
                // whole. The first "title" key in the text wins, even if it sits inside a nested
                // object.
                var titleMatch = Regex.Match(storyboardJson, "\"title\"\\s*:\\s*\"(?<title>(?:\\\\.|[^\"])*)\"", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                if (titleMatch.Success)
                {
                    storyboardTitle = titleMatch.Groups["title"].Value;
                    try
                    {
                        // Wrapping the capture in quotes and deserializing it as a JSON string
                        // turns escapes such as \n or \" into their characters. If that fails, the
                        // raw captured text is kept.
                        storyboardTitle = JsonConvert.DeserializeObject<string>("\"" + storyboardTitle + "\"");
                    }
                    catch
                    {
                    }
                }
            }

            if (string.IsNullOrWhiteSpace(storyboardTitle))
            {
                // Falls back to the working lesson's stored title only when the raw text gave no
                // usable title; a missing sbid skips the lookup.
                Storyboard storyboard = !string.IsNullOrWhiteSpace(sbid) ? _toolWorkingLesson?.Storyboards?[sbid] : null;
                storyboardTitle = storyboard?.Title?.Trim();
            }

            if (string.IsNullOrWhiteSpace(storyboardTitle))
            {
                storyboardTitle = "Untitled storyboard";
            }

            return string.IsNullOrWhiteSpace(sbid) ? "title:" + storyboardTitle : sbid;
        }

        private string GetLessonDisplayTitle()
        {
            string title = _toolWorkingLesson?.Title?.Trim();
            if (!string.IsNullOrWhiteSpace(title)) return title;

            return "Untitled lesson";
        }

        /// <summary>
        /// Title for user-facing messages: the JSON's own title first, then the stored title for
        /// sbid in the working lesson, then "Untitled storyboard".
        /// </summary>
        private string GetStoryboardDisplayTitle(JObject storyboardObject, string sbid)
        {
            string title = ((string)storyboardObject?["title"])?.Trim();
            if (!string.IsNullOrWhiteSpace(title)) return title;

            title = (string.IsNullOrWhiteSpace(sbid) ? null : _toolWorkingLesson?.Storyboards?[sbid])?.Title?.Trim();
            if (!string.IsNullOrWhiteSpace(title)) return title;

            return "Untitled storyboard";
        }

        /// <summary>
        /// Returns user-facing warnings about the finished lesson. One covers mapped containers
        /// that no destination points at; the other covers mapped non-container boards that this
        /// run neither updated, partly updated, failed nor ignored. An empty list comes back when
        /// storyboards or maps are null, no map names an sbid, or the lesson's JSON can't be
        /// parsed.
        /// </summary>
        private List<string> CheckLessonStructure(Lesson lesson)
        {
            List<string> warnings = new List<string>();
            if (lesson?.Storyboards == null || lesson.Maps == null) return warnings;

            // Every sbid referenced by a map, in map order, deduplicated.
            List<string> mappedSbids = new List<string>();
            foreach (ItemMap map in lesson.Maps)
            {
                // A null map is treated as empty.
                foreach (string sbid in map?.ToArray() ?? Array.Empty<string>())
                {
                    // Keeps first-seen order and drops case-insensitive duplicates, so "SB1" after
                    // "sb1" is skipped.
                    if (!string.IsNullOrEmpty(sbid) && !mappedSbids.Contains(sbid, StringComparer.OrdinalIgnoreCase))
                    {
                        mappedSbids.Add(sbid);
                    }
                }
            }

            if (mappedSbids.Count == 0) return warnings;

            JObject lessonJson;
            try
            {
                // The checks below read each storyboard's type, isContainer flag and location
                // values by JSON path on this serialized form.
                lessonJson = JObject.Parse(lesson.ToJsonString(true, false, Newtonsoft.Json.Formatting.None));
            }
            catch (Newtonsoft.Json.JsonException)
            {
                return warnings;
            }

            HashSet<string> containers = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            HashSet<string> targets = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            foreach (JObject storyboard in (lessonJson["storyboards"] as JArray ?? new JArray()).OfType<JObject>())
            {
                string sbid = (string)storyboard["sbid"];
                if (string.IsNullOrEmpty(sbid)) continue;

                // A board counts as a container when its type is "container" (any case) or its
                // isContainer property holds a boolean true; a string "true" does not count.
                object isContainerValue = (storyboard.SelectToken("properties.props.isContainer.value") as JValue)?.Value;
                bool isFlaggedContainer = (isContainerValue is bool flagged) && flagged;
                if (string.Equals((string)storyboard["type"], "container", StringComparison.OrdinalIgnoreCase) || isFlaggedContainer)
                {
                    containers.Add(sbid);
                }

                // Search the whole storyboard JSON for any "location"-typed object,
                // whatever its nesting.
                foreach (JObject node in storyboard.Descendants().OfType<JObject>())
                {
                    // Only objects whose type is exactly "location" (case-sensitive) are treated
                    // as destinations.
                    if (!string.Equals((string)node["type"], "location", StringComparison.Ordinal)) continue;

                    string from = (string)node["value"]?["from"];
                    // A location's from value wins over its to value. With
                    // {"from":"sb2","to":"sb3"} only sb2 becomes a target; to is used only when
                    // from is null or empty.
                    string to = string.IsNullOrEmpty(from) ? (string)node["value"]?["to"] : from;
                    if (!string.IsNullOrEmpty(to)) targets.Add(to);
                }
            }

            // Example: the maps list sb1 and c1, c1 is a container, and no location names c1, so
            // c1 is reported as unreachable.
            List<string> unreachableContainers = mappedSbids.Where(id => containers.Contains(id) && !targets.Contains(id)).ToList();
            // A mapped non-container board counts as unfilled unless it is in _ignoredSbids (when
            // that set exists) or in any of the three outcome sets filled by the Register methods
            // below.
            List<string> unfilledBoards = mappedSbids.Where(id => !containers.Contains(id)
                && (_ignoredSbids == null || !_ignoredSbids.Contains(id))
                && !_updatedStoryboardSbids.Contains(id) && !_partialStoryboardSbids.Contains(id) && !_failedStoryboardSbids.Contains(id)).ToList();

            if (unreachableContainers.Count > 0)
            {
                warnings.Add("These containers can't be reached, because no menu option, decision or other destination points to them (Next skips over containers): " + string.Join(", ", GetStoryboardUserFacingNames(unreachableContainers)) + ". Point a destination at each one, or move its storyboards out of it.");
            }

            if (unfilledBoards.Count > 0)
            {
                warnings.Add("The assistant did not fill these storyboards in this run: " + string.Join(", ", GetStoryboardUserFacingNames(unfilledBoards)) + ". Check them, or generate them with the Storyboard Assistant.");
            }

            if (unreachableContainers.Count > 0 || unfilledBoards.Count > 0)
            {
                // Only the two counts are logged; the storyboard names appear only in the returned
                // warnings.
                AiDiagnosticsLog.Current?.Event("structure_warning", new Dictionary<string, object>
                {
                    ["unreachableContainers"] = unreachableContainers.Count,
                    ["unfilledStoryboards"] = unfilledBoards.Count
                });
            }

            return warnings;
        }

        /// <summary>
        /// Iterator, so the lesson title is read when string.Join starts enumerating, not when the
        /// method is called. An sbid with no stored title is shown as "Untitled storyboard".
        /// </summary>
        private IEnumerable<string> GetStoryboardUserFacingNames(IEnumerable<string> storyboardSbids)
        {
            string lessonTitle = GetLessonDisplayTitle();

            foreach (string sbid in storyboardSbids ?? Enumerable.Empty<string>())
            {
                string storyboardTitle = ((string.IsNullOrWhiteSpace(sbid) ? null : _toolWorkingLesson?.Storyboards?[sbid])?.Title)?.Trim();
                if (string.IsNullOrWhiteSpace(storyboardTitle)) storyboardTitle = "Untitled storyboard";

                yield return "Lesson '" + lessonTitle + "', storyboard '" + storyboardTitle + "'";
            }
        }

        /// <summary>
        /// Raises StoryboardUpdated with the clone taken before the change, so handlers can compare
        /// the old state with the lesson's current one.
        /// </summary>
        private void OnStoryboardUpdated(string sbid, Storyboard oldStoryboard)
        {
            this.StoryboardUpdated?.Invoke(this, new StoryboardUpdatedEventArgs(sbid, oldStoryboard));
        }

        /// <summary>
        /// Last-resort recovery that sets only the existing storyboard's title. It first reads sbid
        /// and title from JsonRepair.TryParseRobust's repaired object. If that gives nothing usable
        /// or throws, it extracts both with the same regexes as GetStoryboardRetryIdentityFromRaw.
        /// It returns false when the lesson is null, the JSON is blank, either field is missing, or
        /// the sbid names no existing storyboard.
        /// </summary>
        private bool TryApplyStoryboardTitleFallback(string storyboardJson, out string sbid, out string warning)
        {
            sbid = null;
            warning = null;

            if (_toolWorkingLesson == null || string.IsNullOrWhiteSpace(storyboardJson)) return false;

            string storyboardTitle = null;

            try
            {
                if (JsonRepair.TryParseRobust(storyboardJson, out JToken repairedToken, out _, out _)
                    && repairedToken is JObject repaired)
                {
                    sbid = ((string)repaired["sbid"])?.Trim();
                    storyboardTitle = ((string)repaired["title"])?.Trim();

                    if (!string.IsNullOrWhiteSpace(sbid) && !string.IsNullOrWhiteSpace(storyboardTitle))
                    {
                        Storyboard existingFromRepair = _toolWorkingLesson.Storyboards[sbid];
                        if (existingFromRepair != null)
                        {
                            // The clone is taken before the edit so StoryboardUpdated receives the
                            // prior state. When the lesson can't be edited, the exception thrown
                            // next is swallowed here. The regex path then throws it again and
                            // returns false, so a read-only lesson is left unchanged.
                            Storyboard oldCloneFromRepair = (Storyboard)existingFromRepair.Clone();
                            if (!StateData.CanEditLesson) throw new OperationCanceledException("The lesson is read-only.");

                            existingFromRepair.Title = storyboardTitle;
                            // Marks that this run changed at least one storyboard.
                            this._toolUpdatedAnyStoryboard = true;
                            this.OnStoryboardUpdated(sbid, oldCloneFromRepair);

                            Storyboard storyboardForMessage = _toolWorkingLesson.Storyboards[sbid];
                            // Reads the title back after the edit and falls back to the sbid if
                            // the storyboard can't be found.
                            warning = $"Storyboard '{storyboardForMessage?.Title ?? sbid}' contained malformed generated data that Impression could not recover automatically. Only its title was updated; review this storyboard before publishing.";
                            return true;
                        }
                    }
                }
            }
            catch
            {
                // The direct regex fallback below handles title fields that are readable
                // even when the surrounding object remains malformed.
            }

            try
            {
                var sbidMatch = Regex.Match(storyboardJson, "\"sbid\"\\s*:\\s*\"(?<sbid>[^\"]+)\"", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                if (sbidMatch.Success)
                {
                    sbid = sbidMatch.Groups["sbid"].Value?.Trim();
                }

                var titleMatch = Regex.Match(storyboardJson, "\"title\"\\s*:\\s*\"(?<title>(?:\\\\.|[^\"])*)\"", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                if (titleMatch.Success)
                {
                    storyboardTitle = titleMatch.Groups["title"].Value;
                    try
                    {
                        storyboardTitle = JsonConvert.DeserializeObject<string>("\"" + storyboardTitle + "\"");
                    }
                    catch
                    {
                        // The regex fallback still preserves the title when JSON string expansion fails.
                    }
                }

                // Both fields are required; a title alone can't locate the storyboard.
                if (string.IsNullOrWhiteSpace(sbid) || string.IsNullOrWhiteSpace(storyboardTitle)) return false;

                Storyboard existing = _toolWorkingLesson.Storyboards[sbid];
                if (existing == null) return false;

                Storyboard oldClone = (Storyboard)existing.Clone();
                if (!StateData.CanEditLesson) throw new OperationCanceledException("The lesson is read-only.");

                // The title is trimmed only here, after unescaping, so surrounding spaces produced
                // by escapes are removed too.
                existing.Title = storyboardTitle.Trim();
                this._toolUpdatedAnyStoryboard = true;
                this.OnStoryboardUpdated(sbid, oldClone);
                warning = $"Storyboard '{storyboardTitle.Trim()}' contained malformed generated data that Impression could not recover automatically. Only its title was updated; review this storyboard before publishing.";
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// A full success moves the sbid into the updated set and out of the failed and partial
        /// sets, so a later success overrides an earlier failure or partial result. A blank sbid is
        /// ignored.
        /// </summary>
        private void RegisterStoryboardUpdateSuccess(string sbid)
        {
            if (string.IsNullOrWhiteSpace(sbid)) return;
            this._updatedStoryboardSbids.Add(sbid);
            this._failedStoryboardSbids.Remove(sbid);
            this._partialStoryboardSbids.Remove(sbid);
        }

        /// <summary>
        /// A partial result takes the board out of the failed set but leaves the updated set alone.
        /// The warning is queued even when the sbid is blank.
        /// </summary>
        private void RegisterStoryboardPartialSuccess(string sbid, string warning)
        {
            if (!string.IsNullOrWhiteSpace(sbid))
            {
                this._partialStoryboardSbids.Add(sbid);
                this._failedStoryboardSbids.Remove(sbid);
            }

            if (!string.IsNullOrWhiteSpace(warning)) this._storyboardUpdateWarnings.Add(this.FormatStoryboardWarningForUser(sbid, warning));
        }

        private void RegisterStoryboardUpdateFailure(string sbid, string error)
        {
            // A failure does not demote a board already updated in this run, but the error is
            // still queued as a warning.
            if (!string.IsNullOrWhiteSpace(sbid) && !this._updatedStoryboardSbids.Contains(sbid)) this._failedStoryboardSbids.Add(sbid);
            if (!string.IsNullOrWhiteSpace(error)) this._storyboardUpdateWarnings.Add(this.FormatStoryboardWarningForUser(sbid, error));
        }

        private string FormatStoryboardWarningForUser(string sbid, string warning)
        {
            // Messages already carrying the "Lesson '" prefix pass through unchanged, so
            // formatting a warning twice does not stack prefixes.
            if (warning.StartsWith("Lesson '", StringComparison.OrdinalIgnoreCase)) return warning;

            string lessonTitle = GetLessonDisplayTitle();
            string storyboardTitle = ((string.IsNullOrWhiteSpace(sbid) ? null : _toolWorkingLesson?.Storyboards?[sbid])?.Title)?.Trim();
            if (string.IsNullOrWhiteSpace(storyboardTitle)) storyboardTitle = "Untitled storyboard";

            string message = warning;
            if (!string.IsNullOrWhiteSpace(sbid))
            {
                // Every occurrence of the raw sbid in the message is replaced by the title. For
                // example, "sb7 is missing a type" for a board titled Intro becomes "Intro is
                // missing a type".
                message = message.Replace(sbid, storyboardTitle);
            }

            return "Lesson '" + lessonTitle + "', storyboard '" + storyboardTitle + "': " + message;
        }

        /// <summary>
        /// Flattens a JSON object's top-level properties into a case-insensitive map. String values
        /// are unescaped and other values keep their raw JSON text, so {"n":3,"s":"a"} gives n→"3"
        /// and s→"a". A later duplicate name overwrites an earlier one. Blank input gives an empty
        /// map. On a parse error or a non-object root, whatever was read before the exception is
        /// returned.
        /// </summary>
        private static Dictionary<string, string> SafeParseArgs(string json)
        {
            var d = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (string.IsNullOrWhiteSpace(json)) return d;

            try
            {
                using (JsonDocument doc = JsonDocument.Parse(json))
                {
                    foreach (JsonProperty p in doc.RootElement.EnumerateObject())
                    {
                        d[p.Name] = p.Value.ValueKind == JsonValueKind.String
                            ? p.Value.GetString()
                            : p.Value.GetRawText();
                    }
                }
            }
            catch { }
            return d;
        }

        /// <summary>
        /// The configured system prompt, when set, comes first; the fixed base-lesson rules follow
        /// it.
        /// </summary>
        private string BuildInstructionsForBaseLesson()
        {
            var sb = new StringBuilder();

            if (!string.IsNullOrWhiteSpace(_systemPrompt))
                sb.AppendLine(_systemPrompt);

            sb.AppendLine(@"
BASE LESSON GENERATION MODE

You are generating ONLY the base lesson structure.

Your task is to:
1) Expand the existing Base lesson JSON into a valid full Lesson JSON document.
2) Create the maps hierarchy that defines the lesson structure.
3) Create a matching storyboard object for every map item using the provided storyboard template.

IMPORTANT:
- The maps hierarchy is the authoritative lesson structure.
- The maps hierarchy defines grouping, module structure, menu structure, container structure, and parent-child relationships.
- Do not rely on storyboard order to imply hierarchy.
- The storyboards array is a flat collection of storyboard objects.
- The maps section defines how those storyboard objects are organized.

MENU AND CONTAINER STRUCTURE:
- The built-in sbType `container` is the general-purpose branch, not a normal content page.
- Give map children only to storyboard types whose childStoryboards field allows them. Use the built-in sbType `container` for general-purpose branches.
- Every menu option points to a built-in `container` holding that option's storyboards, even when the option is a single storyboard: after a storyboard completes, navigation goes to its next sibling, and only the container's end returns the learner to the menu.
- For menu-driven lessons the structure is: Menu -> one built-in container per menu option -> that option's storyboards. A menu branch usually holds several related storyboards.
- Next never enters a container; the only way in is a destination that points at it (a menu option, a decision response, or another location property). Every container must be such a target, or it can never be reached.
- A lesson with several topics that can be studied in any order is built around a storyboard type whose category is `menu`, with one container per topic. Content every topic depends on comes before the menu; a wrap-up comes after it.
- A lesson whose parts build on each other in order is a sequence: divide it into parts with section title storyboards (when the project has that type), never with containers. Do not create one container per storyboard.

STORYBOARD RULES:
- Every storyboard must use the provided storyboard template.
- Only replace the placeholder values for:
  - sbid
  - title
  - category
  - identifier
  - shortid
  - type
- Give every storyboard a concise, meaningful, learner-facing title specific to its purpose or content.
- Never leave a placeholder title such as `New Storyboard`, `Untitled`, or `{enter title here}`.
- Leave the rest of the template structure intact.
- Do not invent authored lesson content yet.

OUTPUT RULES:
- Return ONLY Lesson JSON.
- No markdown.
- No explanation.
- No comments.
");

            return sb.ToString();
        }

        /// <summary>
        /// Builds one user message. Its first part is the text (an empty string when null),
        /// followed by picture parts and then document parts from QuickAttachments.
        /// </summary>
        private static List<ResponseItem> BuildUserInput(string text, IEnumerable<UploadedAssistantFile> imageRefFilesOrNull, IEnumerable<UploadedAssistantFile> quickDocumentsOrNull = null)
        {
            var parts = new List<ResponseContentPart>
            {
                ResponseContentPart.CreateInputTextPart(text ?? "")
            };

            if (imageRefFilesOrNull != null)
            {
                parts.AddRange(QuickAttachments.PictureParts(imageRefFilesOrNull));
            }

            if (quickDocumentsOrNull != null)
            {
                parts.AddRange(QuickAttachments.DocumentParts(quickDocumentsOrNull));
            }

            return new List<ResponseItem>
            {
                ResponseItem.CreateUserMessageItem(parts)
            };
        }

        /// <summary>
        /// True when the assistant text, trimmed and with one pair of surrounding double quotes
        /// removed, equals READY in any case. "\"ready\"" qualifies; "READY." does not.
        /// </summary>
        private static bool IsReadyResponse(OAIResponses response)
        {
            string text = ExtractAssistantText(response) ?? string.Empty;
            text = text.Trim();

            if (text.StartsWith("\"") && text.EndsWith("\"") && text.Length >= 2)
                text = text.Substring(1, text.Length - 2).Trim();

            return string.Equals(text, "READY", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Reads the call's argument JSON by reflection, trying properties named Arguments, then
        /// FunctionArguments, then Args. A string is returned as is, BinaryData through its
        /// parameterless ToString, and anything else through ToString. Returns null for a null
        /// call, no matching property, a null value or any exception.
        /// </summary>
        private static string GetArgsJson(FunctionCallResponseItem call)
        {
            if (call == null) return null;

            var t = call.GetType();
            var p =
                t.GetProperty("Arguments") ??
                t.GetProperty("FunctionArguments") ??
                t.GetProperty("Args");

            if (p == null) return null;

            object raw = p.GetValue(call);
            if (raw == null) return null;

            try
            {
                if (raw is string s) return s;

                var rt = raw.GetType();
                // Matched by type name rather than by type, so no compile-time reference to
                // BinaryData is needed here.
                if (rt.FullName == "System.BinaryData" || rt.Name == "BinaryData")
                {
                    var mi = rt.GetMethod("ToString", Type.EmptyTypes);
                    if (mi != null)
                    {
                        return (string)mi.Invoke(raw, null);
                    }
                }

                return raw.ToString();
            }
            catch { return null; }
        }

        // Available storyboard types shown to the model for base-lesson generation.
        private string BuildBaseStoryboardTypeCatalogForPrompt()
        {
            // The built-in container entry is written first, followed by the eligible layouts in
            // the order GetBaseLessonEligibleLayouts sorts them. Each entry has the same four
            // indented fields.
            var eligible = GetBaseLessonEligibleLayouts();
            var sb = new StringBuilder();

            AppendBuiltInContainerStoryboardType(sb);

            foreach (var l in eligible)
            {
                string sbType = (l.sbType ?? string.Empty).Trim();
                string category = string.IsNullOrWhiteSpace(l.category) ? "unknown" : l.category.Trim();
                string description = GetBaseLessonLayoutDescription(l);
                string childRules = ChildStoryboardRules.Describe(l.sbType, l);

                sb.Append("- sbType: ").AppendLine(sbType);
                sb.Append("  category: ").AppendLine(category);
                sb.Append("  description: ").AppendLine(description);
                sb.Append("  childStoryboards: ").AppendLine(childRules);

                // The canvas line appears only when useCanvas is the string "true" in any case.
                if (string.Equals(l.useCanvas, "true", StringComparison.OrdinalIgnoreCase))
                {
                    sb.AppendLine("  canvas: yes - its canvas can hold positioned elements that carry the canvas interactions listed below");
                }
            }

            // The interactions section is appended only when the action library produced text, so
            // a project without canvas actions gets no empty heading.
            string interactions = BuildCanvasInteractionsForPrompt();
            if (!string.IsNullOrEmpty(interactions))
            {
                sb.AppendLine();
                sb.AppendLine("CANVAS INTERACTIONS (actions a canvas element can carry on any storyboard type marked canvas: yes):");
                sb.AppendLine(interactions);
            }

            return sb.ToString().TrimEnd();
        }

        // The project's canvas action library, as action names with their
        // descriptions: these are the actions a canvas element can carry,
        // independent of any one storyboard type.
        private static string BuildCanvasInteractionsForPrompt()
        {
            try
            {
                // Reads the canvas "Actions" collection and supplies an empty collection of that
                // name as the default.
                global::Impression.Persistence.PersistedPropertiesCollection actions = ProjectProperties.Canvas.GetPPC("Actions", new global::Impression.Persistence.PersistedPropertiesCollection("Actions"));
                if (actions.Length == 0) return string.Empty;

                // The summarizer converts the collection's XML into JSON. The code expects an
                // "actions" object keyed by action name and returns an empty string for any other
                // shape.
                JObject actionsJson = JObject.Parse(CanvasActionsJsonSummarizer.SummarizeActionsToJson(actions.ToXmlString(true), false));
                if (!(actionsJson["actions"] is JObject actionsByName)) return string.Empty;

                var sb = new StringBuilder();
                foreach (JProperty action in actionsByName.Properties())
                {
                    // An action without a description is listed by name alone.
                    string description = NormalizePromptText((string)action.Value?["description"]);
                    sb.Append("- ").Append(action.Name);
                    if (!string.IsNullOrEmpty(description)) sb.Append(": ").Append(description);
                    sb.AppendLine();
                }
                return sb.ToString().TrimEnd();
            }
            catch { return string.Empty; }
        }

        // "container" is built in and is not among the project's layouts, so it is
        // presented as an entry in the same catalog.
        private static void AppendBuiltInContainerStoryboardType(StringBuilder sb)
        {
            sb.Append("- sbType: ").AppendLine("container");
            sb.Append("  category: ").AppendLine("container");
            sb.Append("  description: ").AppendLine("The built-in general-purpose branch: a group of storyboards that form one path.");
            sb.Append("  childStoryboards: ").AppendLine(ChildStoryboardRules.Describe("container", null));
        }

        /// <summary>
        /// Layout summaries the model may choose from. Null entries, entries without an sbType and
        /// "container" are dropped. One entry is kept per trimmed sbType compared
        /// case-insensitively, the first in list order winning, and the result is sorted by sbType.
        /// A null _layoutSummaries gives an empty list.
        /// </summary>
        private List<LayoutSummary> GetBaseLessonEligibleLayouts()
        {
            if (_layoutSummaries == null)
            {
                return new List<LayoutSummary>();
            }

            return _layoutSummaries
                .Where(l => l != null)
                .Where(l => !string.IsNullOrWhiteSpace(l.sbType))
                // Containers are part of the lesson's structure on any project, so the
                // model always has them to use whether or not a layout described them.
                .Where(l => !string.Equals(l.sbType.Trim(), "container", StringComparison.OrdinalIgnoreCase))
                .GroupBy(l => l.sbType.Trim(), StringComparer.OrdinalIgnoreCase)
                .Select(g => g.First())
                .OrderBy(l => l.sbType, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        /// <summary>
        /// Checks each storyboard object in the normalized lesson: its type must be present, must
        /// be an eligible layout type or "container", and its category must match. It returns true
        /// without checking when there are no eligible layouts or no storyboards array. Otherwise
        /// it returns false, and errors lists every mismatch followed by the full type catalog.
        /// </summary>
        private bool ValidateStoryboardTypesAgainstLayoutSummaries(JToken normalizedLessonToken, out string errors)
        {
            errors = string.Empty;
            var eligible = GetBaseLessonEligibleLayouts();
            if (eligible.Count == 0)
            {
                // No described types were available to validate against; do not block generation.
                return true;
            }

            // GetBaseLessonEligibleLayouts already keeps one entry per trimmed sbType, so
            // ToDictionary meets no duplicate keys.
            var eligibleTypes = eligible
                .Where(l => !string.IsNullOrWhiteSpace(l.sbType))
                .ToDictionary(l => l.sbType.Trim(), l => l, StringComparer.OrdinalIgnoreCase);
            var allowedTypes = new HashSet<string>(eligibleTypes.Keys, StringComparer.OrdinalIgnoreCase)
            {
                "container"
            };
            // Category names are used only to add a hint when a category was put in the type
            // field.
            var categoryTokens = new HashSet<string>(CategoryCharBudgets.Keys, StringComparer.OrdinalIgnoreCase);

            JArray storyboards = (normalizedLessonToken as JObject)?["storyboards"] as JArray;
            if (storyboards == null)
            {
                return true;
            }

            var mismatches = new List<string>();
            foreach (var storyboardObject in storyboards.OfType<JObject>())
            {
                string title = ((string)storyboardObject["title"] ?? "(untitled)").Trim();
                string identifier = ((string)storyboardObject["identifier"] ?? "(no identifier)").Trim();
                string type = ((string)storyboardObject["type"] ?? string.Empty).Trim();
                string category = ((string)storyboardObject["category"] ?? string.Empty).Trim();

                if (string.IsNullOrWhiteSpace(type))
                {
                    mismatches.Add($"Storyboard '{title}' ({identifier}) is missing a type. The type must be one of: {string.Join(", ", allowedTypes)}.");
                    continue;
                }

                if (!allowedTypes.Contains(type))
                {
                    // For example, a storyboard with type "menu", where menu is a category key but
                    // no layout's sbType, gets the extra hint sentence.
                    string categoryHint = categoryTokens.Contains(type)
                        ? " It appears to be using a category value as the storyboard type."
                        : string.Empty;
                    mismatches.Add($"Storyboard '{title}' ({identifier}) uses invalid type '{type}'.{categoryHint} Choose one of: {string.Join(", ", allowedTypes)}.");
                    continue;
                }

                if (string.Equals(type, "container", StringComparison.OrdinalIgnoreCase))
                {
                    if (!string.Equals(category, "container", StringComparison.OrdinalIgnoreCase))
                    {
                        mismatches.Add($"Storyboard '{title}' ({identifier}) uses type '{type}' with category '{category}'. The category for '{type}' should be 'container'.");
                    }
                    continue;
                }

                // The lookup can't miss, because container was handled above and every other
                // allowed type is a dictionary key. A layout with a blank category accepts any
                // category.
                string expectedCategory = (eligibleTypes[type].category ?? string.Empty).Trim();
                if (!string.IsNullOrWhiteSpace(expectedCategory) && !string.Equals(category, expectedCategory, StringComparison.OrdinalIgnoreCase))
                {
                    mismatches.Add($"Storyboard '{title}' ({identifier}) uses type '{type}' with category '{category}'. The category for '{type}' should be '{expectedCategory}'.");
                }
            }

            if (mismatches.Count == 0)
            {
                return true;
            }

            // Newlines separate the heading, one line per mismatch, and the catalog, so each
            // problem stays on its own line.
            errors = "Lesson JSON uses storyboard types that do not match described project layouts."
                + "\n" + string.Join("\n", mismatches)
                + "\n\nAvailable described storyboard types:\n"
                + BuildBaseStoryboardTypeCatalogForPrompt();
            return false;
        }
    }
}
