/*
 * Gathers project and storyboard-type information for help answers. ProjectKnowledgeSource checks
 * that the project, lesson and storyboard selection the caller saw are still current. It turns the
 * open lesson, with its in-memory edits, and for project-scope queries every saved lesson, into
 * flat JSON rows for KnowledgeQueryEngine.Execute, and reports problems as an object with an
 * "error" key. ProjectStoryboardKnowledge parses template XML into sorted storyboard-type
 * definitions with ids T1..Tn plus a block of common fields, and Retrieve ranks them against a
 * question to build size-limited text and source labels. ProjectStoryboardKnowledgeCache holds one
 * built snapshot and rebuilds it when its inputs change.
 */
using System.Linq; using Impression.Persistence;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;

namespace ImpressionScribe.AI.Help
{
    internal static class ProjectKnowledgeSource
    {
        /// <summary>
        /// The expected arguments are the objects the caller saw when planning. They are compared
        /// by reference before reading and again after the background scan, so a switch during the
        /// await yields an error instead of stale rows.
        /// </summary>
        internal static async Task<JObject> ReadAsync(KnowledgePlan plan, object expectedDatabase,
            object expectedLesson, object expectedSelection, CancellationToken token)
        {
            // The identity check runs before the null check, so a caller that expected no project
            // still gets the "No project is open" message.
            if (!ReferenceEquals(expectedDatabase, StateData.Database)) return Error("The project changed. Ask again for the current project.");
            if (StateData.Database == null) return Error("No project is open.");
            // needsLesson is true for every scope other than "project", including "selection"; a
            // plan mixing scopes sets both flags.
            bool project = plan.Queries.Any(q => q.Scope == "project"), needsLesson = plan.Queries.Any(q => q.Scope != "project");
            bool selection = plan.Queries.Any(q => q.Scope == "selection");
            if (!ReferenceEquals(expectedLesson, StateData.Lesson)) return Error("The current lesson changed. Ask again.");
            if (needsLesson && StateData.Lesson == null) return Error("No lesson is open.");
            if (selection && (!ReferenceEquals(expectedSelection, StateData.Storyboard) || StateData.Storyboard == null))
                return Error("The storyboard selection changed or no storyboard is selected. Ask again.");
            var database = StateData.Database;
            var current = StateData.Lesson;
            string currentId = current?.LessonID, selectedId = StateData.Storyboard?.SBID;
            // Any content query forces storyboard rows, because authored content is gathered per
            // storyboard.
            bool content = plan.Queries.Any(q => q.NeedsContent),
                 storyboards = content || plan.Queries.Any(q => q.Entity == "storyboards");
            try
            {
                // The open lesson's rows are built here, on the calling thread and before
                // Task.Run, from the in-memory Lesson object, so they include unsaved edits.
                var currentRows = current == null ? new List<JObject>() :
                    LessonRows(current, true, selectedId, storyboards, content, token);
                var result = await Task.Run(() =>
                {
                    var scanned = new List<JObject>();
                    if (!project) scanned.AddRange(currentRows);
                    else
                    {
                        // Only LessonTypes.Lesson entries are scanned, which leaves groups out.
                        // Other lessons are loaded with GetLesson only when storyboards are
                        // needed; otherwise a content-free row is made from the description.
                        var descriptions = database.Lessons.GetDescriptions(false).Where(l => l.LessonType == LessonTypes.Lesson).ToList();
                        foreach (var l in descriptions)
                        {
                            token.ThrowIfCancellationRequested();
                            // The open lesson reuses its prebuilt in-memory rows instead of being
                            // reloaded, so it appears once with is_current set.
                            if (l.LessonID == currentId) scanned.AddRange(currentRows);
                            else if (storyboards) scanned.AddRange(LessonRows(database.Lessons.GetLesson(l.LessonID), false, null, true, content, token));
                            else scanned.Add(LessonRow(l.LessonID, l.Title, l.Identifier, false));
                        }
                        // A lesson-scope query whose open lesson is missing from the saved list
                        // fails here, since that lesson's rows were never added to the scan.
                        if (needsLesson && currentId != null && !descriptions.Any(l => l.LessonID == currentId))
                            return Error("The open lesson is no longer in this project's lesson list. Ask about the current lesson separately.");
                    }
                    token.ThrowIfCancellationRequested();
                    string note = project ? (current == null ? "Project groups are excluded. Results use saved lesson data." :
                        "Project groups are excluded. The open lesson uses its in-memory edits; other lessons use saved data.") :
                        "Current lesson snapshot, including unsaved edits. Storyboard results are not lesson flow order.";
                    return KnowledgeQueryEngine.Execute(plan, scanned, note, token);
                }, token);
                token.ThrowIfCancellationRequested();
                // A second check after the await catches changes made while the scan ran in the
                // background.
                if (!ReferenceEquals(expectedDatabase, StateData.Database) || !ReferenceEquals(expectedLesson, StateData.Lesson) || (selection && !ReferenceEquals(expectedSelection, StateData.Storyboard)))
                    return Error("The project, lesson, or selection changed while reading. Ask again.");
                return result;
            }
            catch (OperationCanceledException) { throw; }
            catch (Exception ex) { return Error("Could not complete the information query: " + ex.Message); }
        }
        private static JObject Error(string text) => new JObject { ["error"] = text };
        /// <summary>
        /// Title and identifier are stored under both plain and lesson_ keys, matching the keys on
        /// storyboard rows, so one filter works across both entities. Lessons are never selected.
        /// </summary>
        private static JObject LessonRow(string id, string title, string identifier, bool current) => new JObject
        {
            ["entity"] = "lessons", ["lesson_id"] = id, ["lesson_title"] = title, ["title"] = title,
            ["identifier"] = identifier, ["lesson_identifier"] = identifier, ["type"] = "Lesson",
            ["is_current"] = current, ["is_selected"] = false, ["content"] = ""
        };
        /// <summary>
        /// Returns the lesson row first, then one row per storyboard in the lesson's order when
        /// includeStoryboards is set. Without includeContent every content field stays empty.
        /// </summary>
        private static List<JObject> LessonRows(Lesson lesson, bool current, string selectedId, bool includeStoryboards,
            bool includeContent, CancellationToken token)
        {
            var lessonRow = LessonRow(lesson.LessonID, lesson.Title, lesson.Identifier, current);
            var rows = new List<JObject> { lessonRow };
            if (!includeStoryboards) return rows;
            var text = new List<string>();
            if (includeContent) text.Add(KnowledgeQueryEngine.AuthoredText(lesson.Properties.ToJson(false)));
            foreach (var sb in lesson.Storyboards)
            {
                token.ThrowIfCancellationRequested();
                string authored = includeContent ? KnowledgeQueryEngine.AuthoredText(sb.ToJson(false)) : "";
                if (includeContent) text.Add(sb.Title + "\n" + authored);
                // A storyboard counts as selected only in the current lesson and only when its
                // SBID equals selectedId; rows from other lessons pass a null id.
                rows.Add(new JObject
                {
                    ["entity"] = "storyboards", ["lesson_id"] = lesson.LessonID,
                    ["lesson_title"] = lesson.Title, ["lesson_identifier"] = lesson.Identifier,
                    ["storyboard_id"] = sb.SBID, ["title"] = sb.Title, ["identifier"] = sb.Identifier,
                    ["type"] = sb.SBType, ["category"] = sb.Category.ToString(), ["is_current"] = current,
                    ["is_selected"] = current && sb.SBID == selectedId, ["content"] = authored
                });
            }
            // The lesson's content is its properties' authored text followed by each storyboard's
            // title and text, joined by newlines.
            if (includeContent) lessonRow["content"] = string.Join("\n", text);
            return rows;
        }
    }

    internal sealed class ProjectStoryboardKnowledgeCache
    {
        private object _project; private string _templates, _common; private ProjectStoryboardKnowledge _snapshot;
        /// <summary>
        /// A null project clears the cache and returns null. Otherwise the snapshot is rebuilt when
        /// the project reference differs or either string differs by value. Fields are assigned
        /// only after Build returns, so a Build that throws leaves the previous snapshot in place.
        /// </summary>
        internal ProjectStoryboardKnowledge Refresh(object project, string templates, string common)
        {
            if (project == null) { Clear(); return null; }
            if (!ReferenceEquals(project, _project) || templates != _templates || common != _common)
            {
                var next = ProjectStoryboardKnowledge.Build(templates, common);
                _project = project; _templates = templates; _common = common; _snapshot = next;
            }
            return _snapshot;
        }
        internal void Clear() { _project = null; _templates = _common = null; _snapshot = null; }
    }

    /// <summary>
    /// Text is the assembled block; Labels holds one label per bracketed id in Text, with the [T0]
    /// catalog label first.
    /// </summary>
    internal sealed class StoryboardKnowledgeReferences
    {
        internal string Text;
        internal List<string> Labels = new List<string>();
    }

    internal sealed class ProjectStoryboardKnowledge
    {
        /// <summary>
        /// Detail holds newline-separated lines whose first line is the clipped description; Id is
        /// set after sorting.
        /// </summary>
        private sealed class Definition
        {
            internal string Id, Name, Category, Description, Detail;
        }
        private readonly List<Definition> _definitions;
        private readonly string _common;
        /// <summary>
        /// Counts templates that had a Layout property but could not be read as Layout XML.
        /// </summary>
        private readonly int _unreadable;
        /// <summary>
        /// Terms drops these words from every term set, so filler and common domain words add
        /// nothing to match scores.
        /// </summary>
        private static readonly HashSet<string> Stop = new HashSet<string>(
            "a an the i me my our this that project lesson storyboard scribe impression how what where which can could would do does is are to of for and or in on with about create make add new use using please explain".Split(' '));
        private ProjectStoryboardKnowledge(List<Definition> definitions, string common, int unreadable)
        { _definitions = definitions; _common = common; _unreadable = unreadable; }
        /// <summary>
        /// Tags become spaces before entities are decoded, then whitespace is collapsed:
        /// "&lt;b&gt;Hi&lt;/b&gt;&amp;amp;  there" becomes "Hi &amp; there".
        /// </summary>
        private static string Plain(string value) => Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(value ?? "", @"<[^>]*>", " ")), @"\s+", " ").Trim();
        /// <summary>
        /// A clipped result can exceed length by the ten characters of the " [excerpt]" marker.
        /// </summary>
        private static string Clip(string value, int length) => value.Length <= length ? value : value.Substring(0, length) + " [excerpt]";
        /// <summary>
        /// Splits lowercase-to-uppercase boundaries and keeps lowercase letter and digit runs. Stop
        /// words are removed before a trailing "s" is trimmed from words longer than three letters
        /// that don't end in "ss". "ImageFiles" gives {image, file}, while a run of capitals such
        /// as "XMLFile" stays one word, "xmlfile".
        /// </summary>
        private static HashSet<string> Terms(string value) => new HashSet<string>(Regex.Matches(Regex.Replace(value ?? "", @"(?<=[a-z])(?=[A-Z])", " ").ToLowerInvariant(), @"[a-z0-9]+").Cast<Match>().Select(m => m.Value).Where(w => !Stop.Contains(w))
            .Select(w => w.Length > 3 && w.EndsWith("s") && !w.EndsWith("ss") ? w.Substring(0, w.Length - 1) : w));
        /// <summary>
        /// A direct Layout child is copied, so later attribute changes don't touch the templates
        /// tree. Otherwise the text is parsed, and if that fails it is parsed once more after HTML
        /// decoding; a second failure throws XmlException to Build.
        /// </summary>
        private static System.Xml.Linq.XElement ReadLayout(System.Xml.Linq.XElement property)
        {
            var direct = property.Element("Layout");
            if (direct != null) return new System.Xml.Linq.XElement(direct);
            var raw = property.Value;
            try { return System.Xml.Linq.XElement.Parse(raw); }
            catch (System.Xml.XmlException) { return System.Xml.Linq.XElement.Parse(WebUtility.HtmlDecode(raw)); }
        }
        /// <summary>
        /// A malformed templates root throws out of Build. Inside the loop only XmlException is
        /// counted as unreadable; other exceptions propagate.
        /// </summary>
        internal static ProjectStoryboardKnowledge Build(string templates, string common)
        {
            var defs = new List<Definition>(); int bad = 0;
            if (!string.IsNullOrWhiteSpace(templates))
                foreach (var item in System.Xml.Linq.XElement.Parse(templates).Elements("ppcProp"))
                {
                    // Templates without a Layout property or without a name are skipped without
                    // being counted as unreadable.
                    var prop = item.Descendants("stringProp").FirstOrDefault(p => (string)p.Attribute("name") == "Layout");
                    if (prop == null) continue;
                    try
                    {
                        var name = (string)item.Attribute("name"); if (string.IsNullOrWhiteSpace(name)) continue;
                        var layout = ReadLayout(prop);
                        if (layout.Name.LocalName != "Layout") { bad++; continue; }
                        // The template name is written onto the copied layout as sbType before
                        // summarizing.
                        layout.SetAttributeValue("sbType", name);
                        var summary = LayoutSummarizer.SummarizeStoryboardLayoutXml(layout.ToString());
                        string desc = Plain(summary.description + " " + (string)layout.Element("Description"));
                        var detail = new System.Text.StringBuilder(Clip(desc, 1400));
                        if (summary.childStoryboards != null) detail.Append("\nChild storyboards: " + summary.childStoryboards + ". Allowed types/categories: " + string.Join(", ", summary.childTypes ?? new List<string>()) + ".");
                        if (summary.children != null) foreach (var kind in summary.children.items)
                        {
                            detail.Append("\nChild element: " + kind.Key + " (" + kind.Value.elementType + "). " + Plain(kind.Value.meta));
                            // The child's SequencerItem element provides the scope for captions;
                            // if none is found, Caption returns null and the raw field name is
                            // used.
                            var childScope = layout.Descendants().FirstOrDefault(e => e.Name.LocalName.EndsWith("SequencerItem") && (string)e.Attribute("propertyName") == kind.Key);
                            foreach (var f in kind.Value.properties) AddField(detail, kind.Key + "." + f.Key, f.Value, Caption(childScope, f.Key));
                        }
                        foreach (var f in summary.properties) AddField(detail, f.Key, f.Value, Caption(layout, f.Key));
                        defs.Add(new Definition { Name = name, Category = summary.category, Description = desc, Detail = detail.ToString() });
                    }
                    catch (System.Xml.XmlException) { bad++; }
                }
            // Ids follow the case-insensitive name order, so adding or renaming a template can
            // renumber the others.
            defs = defs.OrderBy(d => d.Name, StringComparer.OrdinalIgnoreCase).ToList();
            for (int i = 0; i < defs.Count; i++) defs[i].Id = "T" + (i + 1);
            var c = new System.Text.StringBuilder();
            // Each common property becomes one line, "caption (propertyName): description", with
            // the property name standing in for a missing caption.
            if (!string.IsNullOrWhiteSpace(common))
                foreach (var p in OpenAI.CommonLayoutSummarizer.FromXml(common).properties) c.AppendLine((p.caption ?? p.propertyName) + " (" + p.propertyName + "): " + Plain(p.description));
            return new ProjectStoryboardKnowledge(defs, c.ToString(), bad);
        }
        /// <summary>
        /// Matches only the last dot-separated segment, so "Item.Text" looks for propertyName
        /// "Text".
        /// </summary>
        private static string Caption(System.Xml.Linq.XElement scope, string property) => (string)(scope?.Descendants().FirstOrDefault(e => (string)e.Attribute("propertyName") == property.Split('.').Last())?.Attribute("caption"));
        /// <summary>
        /// Produces lines such as "Field Size (Size): Text size. Choices: Small, Large References:
        /// Image."
        /// </summary>
        private static void AddField(System.Text.StringBuilder text, string name, LayoutPropertySummary field, string caption)
        {
            text.Append("\nField " + (string.IsNullOrWhiteSpace(caption) ? name : Plain(caption) + " (" + name + ")") + ": " + Plain(field.description));
            if (field.allowedValues.Count > 0)
                text.Append(" Choices: " + string.Join(", ", field.allowedValues));
            if (field.targetElementType != null)
                text.Append(" References: " + field.targetElementType + ".");
        }
        /// <summary>
        /// The first detail line is clipped to 700 characters. Remaining lines are ordered by term
        /// overlap with the question, ties keeping their original order, clipped to 400, and added
        /// only while the total stays within 1800. A line that doesn't fit is skipped, but a
        /// shorter one later can still be added.
        /// </summary>
        private static string MatchingDetails(Definition definition, HashSet<string> words)
        {
            var lines = definition.Detail.Split('\n');
            var output = new System.Text.StringBuilder(Clip(lines[0], 700));
            foreach (var line in lines.Skip(1).Select((value, index) => new { value, index, score = Terms(value).Intersect(words).Count() })
                .OrderByDescending(l => l.score).ThenBy(l => l.index))
            {
                string item = Clip(line.value, 400);
                if (output.Length + item.Length + 1 <= 1800) output.Append("\n" + item);
            }
            return output.ToString() + "\n(Selected metadata excerpts; other fields may exist.)";
        }
        /// <summary>
        /// preferredIds names definitions to force to the top. catalogBudget overrides the catalog
        /// size limit, which defaults to 4800 characters with details and 1800 without.
        /// </summary>
        internal StoryboardKnowledgeReferences Retrieve(string question, bool includeDetails = true, IEnumerable<string> preferredIds = null, int? catalogBudget = null)
        {
            var result = new StoryboardKnowledgeReferences();
            var words = Terms(question);
            var preferred = new HashSet<string>(preferredIds ?? Enumerable.Empty<string>());
            var commonTerms = new HashSet<string>(words);
            // Names of preferred definitions widen the terms used to select common-field lines.
            foreach (var d in _definitions.Where(d => preferred.Contains(d.Id))) commonTerms.UnionWith(Terms(d.Name));
            // Score = 10000 if preferred, plus 6 per name term, 3 per description term and 1 per
            // detail term shared with the question. For "add a quiz with images" the words are
            // {quiz, image}; "Image Quiz" with "image" in its description and both words in its
            // detail scores 12+3+2=17.
            var ranked = _definitions.Select(d => new { d, score = (preferred.Contains(d.Id) ? 10000 : 0) + Terms(d.Name).Intersect(words).Count() * 6 + Terms(d.Description).Intersect(words).Count() * 3 + Terms(d.Detail).Intersect(words).Count() })
                .OrderByDescending(d => d.score).ThenBy(d => d.d.Name, StringComparer.OrdinalIgnoreCase).ToList();
            var catalog = new System.Text.StringBuilder(); int added = 0;
            foreach (var r in ranked)
            {
                var d = r.d;
                string line = "[" + d.Id + "] " + d.Name + " (" + d.Category + "): " + Clip(d.Description, 180) + "\n";
                // Lines that overflow the budget are skipped rather than ending the loop, so later
                // shorter lines can still fit; labels follow the lines that were added.
                if (catalog.Length + line.Length <= (catalogBudget ?? (includeDetails ? 4800 : 1800)))
                {
                    catalog.Append(line);
                    added++;
                    result.Labels.Add("[" + d.Id + "] Project storyboard type: " + d.Name);
                }
            }
            // A null category is counted as "unknown"; the counts cover all readable definitions,
            // not only those shown.
            string categories = string.Join(", ", _definitions.GroupBy(d => d.Category ?? "unknown").OrderBy(g => g.Key).Select(g => g.Key + "=" + g.Count()));
            var output = new System.Text.StringBuilder(
                "[T0] Current project's available storyboard definitions. Showing " + added + " of " + _definitions.Count + " readable types; " + _unreadable + " definitions could not be read. Counts by category across readable definitions: " + categories + ". This is a type catalog, not authored lesson content. Omitted or unreadable definitions mean the displayed names are incomplete.\n" + catalog);
            result.Labels.Insert(0, "[T0] Current project's storyboard type catalog (" + added + "/" + _definitions.Count + ")");
            // Up to three definitions with a positive score get detail excerpts; with an empty
            // question and nothing preferred, none do.
            if (includeDetails) foreach (var r in ranked.Where(d => d.score > 0).Take(3))
            {
                output.Append("\n[" + r.d.Id + "] " + r.d.Name + " — matching definition details:\n" + MatchingDetails(r.d, words) + "\n");
            }
            // Only common-field lines sharing a term with the question or preferred names are
            // included, clipped to 1100 characters together.
            if (includeDetails && Terms(_common).Overlaps(commonTerms))
            {
                var commonMatches = _common.Split('\n').Where(l => Terms(l).Overlaps(commonTerms)).ToList();
                output.Append("\n[TC] Current project's common storyboard fields:\n" + Clip(string.Join("\n", commonMatches), 1100));
                result.Labels.Add("[TC] Project common storyboard fields");
            }
            result.Text = output.ToString();
            return result;
        }
    }
}
