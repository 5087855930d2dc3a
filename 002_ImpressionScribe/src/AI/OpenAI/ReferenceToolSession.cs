/*
 * Gives a model two function tools for a lesson's reference documents during a generation run, and
 * records what they were used for. StartAsync builds a session from the current library
 * connection. The session supplies prompt guidance text and the tool definitions, and ExecuteAsync
 * routes each tool call. A search goes to the reference source, and each hit gets an R id through
 * the session's ReferenceUseReport; a record call attaches known ids to a storyboard id. The
 * report keeps passages, searches and uses under one lock and builds the Summary and Details text
 * from them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Impression.References;
using Impression.References.Pipe;
using OpenAI.Responses;

namespace ImpressionScribe.AI.OpenAI;

/// <summary>
/// The tools a storyboard-generation run uses to reach the lesson's reference documents: search_references
/// and record_sources (which storyboard used which passages).
/// The report it builds is what the author sees afterwards.
/// </summary>
public sealed class ReferenceToolSession
{
    /// <summary>
    /// The guidance strings below spell these tool names out literally, so renaming a constant
    /// means changing that text too.
    /// </summary>
    public const string SearchToolName = "search_references";
    public const string RecordToolName = "record_sources";

    /// <summary>
    /// DefaultResults applies when maxResults is missing, not an integer, or not positive, and
    /// MaxResults caps larger requests; MaxPassageChars shortens only the text sent to the model,
    /// while the report keeps the full hit text.
    /// </summary>
    private const int DefaultResults = 6;
    private const int MaxResults = 10;
    private const int MaxPassageChars = 2500;

    private readonly IReferenceSource _source;

    private ReferenceToolSession(IReferenceSource source)
    {
        _source = source;
        // Ids are sorted ordinally before joining, so the same set of documents gives the same key
        // in any order: ids "b" and "a" give "a|b".
        DocumentKey = string.Join("|", source.Documents.Select(d => d.Id).OrderBy(id => id, StringComparer.Ordinal));
        // The report keeps titles in the source's own order; these are the titles the guidance
        // text lists.
        Report = new ReferenceUseReport(source.Documents.Select(d => d.Title).ToList());
    }

    public string DocumentKey { get; }

    /// <summary>
    /// A session for a lesson, or null when there is no reference library, no lesson, or no source for it.
    /// </summary>
    public static async Task<ReferenceToolSession?> StartAsync(string? lessonId, CancellationToken token)
    {
        var library = ReferenceLibraryConnection.Current;
        // Returns null without contacting the library when there is no connection or the lesson id
        // is null or empty.
        if (library == null || string.IsNullOrEmpty(lessonId)) return null;
        var source = await library.GetSourceAsync(token, lessonId).ConfigureAwait(false);
        // Only the first item of the returned value is used as the source.
        return source == null ? null : new ReferenceToolSession(source.Item1);
    }

    public ReferenceUseReport Report { get; }

    /// <summary>
    /// The comparison is exact and case-sensitive, so callers can use it to decide which function
    /// calls to pass to ExecuteAsync.
    /// </summary>
    public bool Handles(string functionName) => functionName == SearchToolName || functionName == RecordToolName;

    /// <summary>
    /// Text appended to the storyboard system prompt: what the tools are for, and the rules for citing.
    /// </summary>
    public string Guidance(string storyboardId = null)
    {
        // With a storyboard id, the model is told to record its passages for that storyboard.
        var builder = new StringBuilder();
        builder.AppendLine("REFERENCES: this lesson's reference documents are " + JoinTitles(Report.Documents) + ".");
        builder.AppendLine("- For every technical fact you write (procedures, values, names of controls, warnings, specifications), call search_references(query) and use what the passages say. Search in your own words for the subject, several times if needed; each passage has an id (R1, R2, ...), its document, page and section.");
        builder.AppendLine("- Prefer the references over general knowledge. When the references do not cover something, you may use general knowledge, but never contradict a reference.");
        builder.AppendLine("- Passages marked aiWritten are a model's description of a figure, table or symbol in the document: use them for what the figure shows, with that in mind.");
        // A given storyboard id is inserted as-is between single quotes, so the model is told the
        // exact id to pass back to record_sources.
        builder.AppendLine(string.IsNullOrEmpty(storyboardId)
            ? "- After writing a storyboard that uses reference passages, call record_sources(storyboardId, passageIds) with that storyboard's sbid and the ids of the passages you actually relied on (not every passage you saw)."
            : "- Before you return this storyboard, if you used reference passages, call record_sources(storyboardId='" + storyboardId + "', passageIds) with the ids of the passages you actually relied on (not every passage you saw).");
        builder.AppendLine("- The learner-facing text must not mention the references, passage ids, pages or sections; the sources are recorded for the author only.");
        return builder.ToString();
    }

    /// <summary>For the structure run, before any storyboard exists: use the references to plan the parts and titles.</summary>
    public string StructureGuidance()
    {
        var builder = new StringBuilder();
        builder.AppendLine("REFERENCES: this lesson's reference documents are " + JoinTitles(Report.Documents) + ".");
        builder.AppendLine("- Before planning the structure, call search_references(query) to learn what the references cover for this subject: its main topics, procedures, safety requirements and the order in which they are done. Search several times with different words.");
        builder.AppendLine("- Base the lesson's parts and storyboard titles on what the references cover, so the content written later can be grounded in them. Titles must not mention the references.");
        return builder.ToString();
    }

    /// <summary>
    /// Depends on CreateSearchTool being first in the Tools array.
    /// </summary>
    public ResponseTool SearchTool => Tools[0];

    /// <summary>The tools, registered with the model for this run.</summary>
    public IReadOnlyList<ResponseTool> Tools { get; } = new[] { CreateSearchTool(), CreateRecordTool() };

    /// <summary>
    /// Any function name other than SearchToolName is handled as record_sources, so callers pass
    /// only names for which Handles is true.
    /// </summary>
    public async Task<string> ExecuteAsync(string functionName, string argsJson, CancellationToken token)
    {
        // ParseArgs never throws on bad JSON; it yields an empty object, so every property read
        // below falls back to its default. The using disposes the document after the call.
        using var args = ParseArgs(argsJson);
        var root = args.RootElement;
        if (functionName == SearchToolName)
        {
            var query = GetString(root, "query");
            var max = DefaultResults;
            // Worked values: 3 stays 3, 25 becomes 10, and 0, -1 or 2.5 (TryGetInt32 fails) leave
            // the default of 6.
            if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("maxResults", out var m) && m.ValueKind == JsonValueKind.Number && m.TryGetInt32(out var n) && n > 0)
                max = Math.Min(n, MaxResults);
            return await SearchAsync(query, max, token).ConfigureAwait(false);
        }
        // A missing or non-string storyboardId is null here; RecordUse turns it into the empty
        // target, which the report shows as "The answer".
        var storyboardId = GetString(root, "storyboardId");
        var ids = new List<string>();
        if (root.ValueKind == JsonValueKind.Object && root.TryGetProperty("passageIds", out var p) && p.ValueKind == JsonValueKind.Array)
        {
            foreach (var e in p.EnumerateArray())
                if (e.ValueKind == JsonValueKind.String) ids.Add(e.GetString());
        }
        return Report.RecordUse(storyboardId, ids);
    }

    private async Task<string> SearchAsync(string query, int max, CancellationToken token)
    {
        // An empty query gets an error object back for the model and is not recorded as a search.
        if (string.IsNullOrWhiteSpace(query))
            return Serialize(new { error = "Give a query: the subject to look up, in your own words." });
        var result = await _source.SearchAsync(new ReferenceQuery
        {
            Text = query.Trim(), MaxResults = max
        }, token).ConfigureAwait(false);
        var passages = new List<object>();
        var ids = new List<string>();
        foreach (var hit in result.Hits)
        {
            // Remember returns the passage already made for a hit seen earlier in the run, so the
            // same passage keeps one R id across searches.
            var passage = Report.Remember(hit);
            ids.Add(passage.Id);
            var text = hit.Text ?? string.Empty;
            // A 3000-character passage is cut to its first 2500 characters plus an ellipsis.
            if (text.Length > MaxPassageChars) text = text.Substring(0, MaxPassageChars) + "…";
            passages.Add(new
            {
                id = passage.Id,
                document = hit.DocumentTitle,
                page = passage.Page,
                section = hit.SectionPath,
                kind = hit.Kind,
                aiWritten = passage.AiWritten,
                text
            });
        }
        // Recorded even when nothing was found, so the report can list searches that returned
        // nothing.
        Report.RecordSearch(query.Trim(), ids);
        if (passages.Count == 0)
            return Serialize(new { passages, note = "Nothing found. Try other words for the subject, or a broader query." + Warnings(result) });
        return Serialize(new { passages, note = Warnings(result).Trim() });
    }

    private static string Warnings(ReferenceSearchResult result) =>
        result.Warnings.Count == 0 ? string.Empty : " " + string.Join(" ", result.Warnings);

    /// <summary>
    /// Strict mode needs every property listed as required, so maxResults is required and the
    /// schema text says 0 means 6, which ExecuteAsync maps to DefaultResults.
    /// </summary>
    private static ResponseTool CreateSearchTool() => ResponseTool.CreateFunctionTool(
        SearchToolName,
        "Searches the lesson's reference documents (manuals, publications) by meaning and exact words, figures and tables included. Returns passages with an id, document, page and section.",
        BinaryData.FromString("""
{
  "type": "object",
  "properties": {
    "query": { "type": "string", "description": "What to look up in the lesson's reference documents, in plain words (for example 'testing continuity with the meter')." },
    "maxResults": { "type": "integer", "description": "How many passages to return (1-10; 6 if 0)." }
  },
  "required": ["query", "maxResults"],
  "additionalProperties": false
}
"""),
        strictModeEnabled: true);

    /// <summary>
    /// An empty storyboardId is accepted and is reported under "The answer".
    /// </summary>
    private static ResponseTool CreateRecordTool() => ResponseTool.CreateFunctionTool(
        RecordToolName,
        "Records which reference passages a storyboard's content relies on, for the author's review. Not shown to learners.",
        BinaryData.FromString("""
{
  "type": "object",
  "properties": {
    "storyboardId": { "type": "string", "description": "The sbid of the storyboard the passages were used for; empty when the answer is not a storyboard." },
    "passageIds": { "type": "array", "items": { "type": "string" }, "description": "The ids (R1, R2, ...) of the passages you relied on." }
  },
  "required": ["storyboardId", "passageIds"],
  "additionalProperties": false
}
"""),
        strictModeEnabled: true);

    private static JsonDocument ParseArgs(string json)
    {
        // Empty or whitespace input and unparsable JSON both become an empty object.
        try { return JsonDocument.Parse(string.IsNullOrWhiteSpace(json) ? "{}" : json); }
        catch (JsonException) { return JsonDocument.Parse("{}"); }
    }

    private static string GetString(JsonElement root, string name)
    {
        // Returns null when the root is not an object, the property is missing, or its value is
        // not a string.
        return root.ValueKind == JsonValueKind.Object && root.TryGetProperty(name, out var v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;
    }

    private static string Serialize(object value) => JsonSerializer.Serialize(value);

    internal static string JoinTitles(IList<string> titles)
    {
        var quoted = titles.Select(t => "\"" + t + "\"").ToList();
        // Worked values: no titles give "(none)", one gives "\"A\"", and three give "\"A\", \"B\"
        // and \"C\"".
        return quoted.Count <= 1 ? quoted.FirstOrDefault() ?? "(none)" : string.Join(", ", quoted.Take(quoted.Count - 1)) + " and " + quoted[quoted.Count - 1];
    }
}

/// <summary>One reference passage a search returned, numbered so the model can cite and the author can read.</summary>
public sealed class ReferencePassage
{
    /// <summary>
    /// Id is the R id the model cites; HitId is the source's own hit id and may be null.
    /// </summary>
    public string Id { get; set; }
    public string HitId { get; set; }
    public string Document { get; set; }
    public string Page { get; set; }
    public string Section { get; set; }
    public string Kind { get; set; }
    public bool AiWritten { get; set; }
    public string Text { get; set; }
    public string Citation { get; set; }
}

/// <summary>
/// What the references contributed to one generation run: what each search returned, and which passages each
/// storyboard's content relied on. Built while the tools run. Thread-safe.
/// </summary>
public sealed class ReferenceUseReport
{
    /// <summary>
    /// Static and incremented atomically, so R numbers are unique across every report in the
    /// process and do not restart at R1 for a new run.
    /// </summary>
    private static int s_lastPassage;

    private readonly List<ReferencePassage> _passages = new List<ReferencePassage>();
    /// <summary>
    /// _byHit is keyed by the hit id, or by title and text when the id is null; _byId ignores case,
    /// so "r3" finds "R3".
    /// </summary>
    private readonly Dictionary<string, ReferencePassage> _byHit = new Dictionary<string, ReferencePassage>(StringComparer.Ordinal);
    private readonly Dictionary<string, ReferencePassage> _byId = new Dictionary<string, ReferencePassage>(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Each entry pairs the trimmed query with the ids it returned, in call order.
    /// </summary>
    private readonly List<Tuple<string, List<string>>> _searches = new List<Tuple<string, List<string>>>();
    /// <summary>
    /// Maps the trimmed storyboard id (empty for a plain answer) to the ids recorded for it, in
    /// first-recorded order, without duplicates.
    /// </summary>
    private readonly Dictionary<string, List<string>> _used = new Dictionary<string, List<string>>(StringComparer.OrdinalIgnoreCase);
    private readonly object _gate = new object();

    public ReferenceUseReport(IList<string> documents)
    {
        Documents = documents ?? new List<string>();
        Started = DateTime.Now;
    }

    public IList<string> Documents { get; }
    public DateTime Started { get; }

    /// <summary>
    /// True when the references were consulted to plan a structure rather than cited by storyboards.
    /// </summary>
    public bool ConsultOnly { get; set; }

    /// <summary>What the author asked for.</summary>
    public string Request { get; set; }

    /// <summary>
    /// This property and the next take the lock because the tools may add searches and uses while
    /// the report is read.
    /// </summary>
    public int SearchCount
    {
        get { lock (_gate) return _searches.Count; }
    }

    public int UsedPassageCount
    {
        // Counts distinct passages over all targets, so a passage cited by two storyboards counts
        // once.
        get { lock (_gate) return UsedPassages().Count; }
    }

    internal ReferencePassage Remember(ReferenceHit hit)
    {
        lock (_gate)
        {
            // With no hit id, two hits with the same document title and text collapse into one
            // passage.
            var key = hit.Id ?? (hit.DocumentTitle + "\n" + hit.Text);
            if (_byHit.TryGetValue(key, out var existing)) return existing;

            // Only an exact, case-sensitive Origin of "derived" marks the passage as AI-written.
            var aiWritten = string.Equals(hit.Origin, "derived", StringComparison.Ordinal);
            // The page prefers the trimmed page label, then the numeric page in invariant form,
            // else null.
            var passage = new ReferencePassage
            {
                Id = "R" + Interlocked.Increment(ref s_lastPassage).ToString(System.Globalization.CultureInfo.InvariantCulture),
                HitId = hit.Id,
                Document = hit.DocumentTitle,
                Page = string.IsNullOrWhiteSpace(hit.PageLabel) ? hit.Page?.ToString(System.Globalization.CultureInfo.InvariantCulture) : hit.PageLabel.Trim(),
                Section = hit.SectionPath,
                Kind = hit.Kind,
                AiWritten = aiWritten,
                Text = hit.Text,
                Citation = FactCheckerService.Citation(hit)
            };
            _passages.Add(passage);
            _byHit[key] = passage;
            _byId[passage.Id] = passage;
            return passage;
        }
    }

    internal void RecordSearch(string query, List<string> passageIds)
    {
        lock (_gate) _searches.Add(Tuple.Create(query, passageIds));
    }

    /// <summary>
    /// Called by the record_sources tool with the ids the model says a storyboard's content relied on.
    /// Returns what to tell the model back: which of them were real, and what to do with the rest.
    /// </summary>
    internal string RecordUse(string storyboardId, List<string> passageIds)
    {
        lock (_gate)
        {
            var target = (storyboardId ?? string.Empty).Trim();
            var known = new List<string>();
            var unknown = new List<string>();
            foreach (var raw in passageIds ?? new List<string>())
            {
                // Surrounding spaces and brackets are removed, so " [r2] " matches R2 and is
                // stored as the canonical "R2"; blank ids are dropped without being listed as
                // unknown.
                var id = (raw ?? string.Empty).Trim().Trim('[', ']');
                if (_byId.ContainsKey(id)) known.Add(_byId[id].Id);
                else if (id.Length > 0) unknown.Add(id);
            }
            // The target entry is created even when no id is known, so it can exist with an empty
            // list; Details skips such entries.
            if (!_used.TryGetValue(target, out var list)) _used[target] = list = new List<string>();
            foreach (var id in known)
                if (!list.Contains(id)) list.Add(id);
            // With R1 known and X9 not, the reply is ok true, recorded 1, notRecognized ["X9"]; ok
            // is false only when no id was recognized. recorded also counts ids that were already
            // on the list.
            return unknown.Count == 0
                ? JsonSerializer.Serialize(new { ok = true, recorded = known.Count })
                : JsonSerializer.Serialize(new { ok = known.Count > 0, recorded = known.Count, notRecognized = unknown, note = "Use only ids returned by search_references in this run." });
        }
    }

    /// <summary>
    /// Does not take the lock itself, so callers must hold _gate; the result follows discovery
    /// order.
    /// </summary>
    private List<ReferencePassage> UsedPassages()
    {
        var ids = new HashSet<string>(_used.Values.SelectMany(v => v), StringComparer.OrdinalIgnoreCase);
        return _passages.Where(p => ids.Contains(p.Id)).ToList();
    }

    /// <summary>A sentence for the chat reply: what actually informed the answer.</summary>
    public string Summary
    {
        get
        {
            lock (_gate)
            {
                // Checks run in this order: consult-only runs with passages, then recorded use,
                // then no searches, then searches with no hits, then hits that were never
                // recorded; a consult-only run without passages falls through to the later
                // sentences.
                if (ConsultOnly && _passages.Count > 0)
                    return "The structure was planned from " + Count(_passages.Count, "passage") + " found in " + Count(_searches.Count, "search", "es") + " of the lesson's references: " + PagesByDocument(_passages) + ".";
                var used = UsedPassages();
                if (used.Count > 0)
                {
                    // Distinct document titles, with a null title counted as "Reference".
                    var docs = used.Select(p => p.Document ?? "Reference").Distinct().Count();
                    return "Based on " + Count(used.Count, "passage") + " from " + Count(docs, "reference") + ": " + PagesByDocument(used) + ".";
                }
                if (_searches.Count == 0)
                    return "The lesson's references (" + string.Join(", ", Documents) + ") were not searched for this request; no reference passages were used.";
                if (_passages.Count == 0)
                    return "The lesson's references were searched " + Count(_searches.Count, "time") + " but nothing relevant was found; this is from the model's general knowledge.";
                return "The lesson's references were searched " + Count(_searches.Count, "time") + " and " + Count(_passages.Count, "passage") + " found, but the model recorded none as used.";
            }
        }
    }

    /// <summary>The full report, for the dialog: which passages informed which storyboard, and what was searched.</summary>
    public string Details
    {
        get
        {
            lock (_gate)
            {
                var text = new StringBuilder();
                text.AppendLine("Sources for: " + (string.IsNullOrWhiteSpace(Request) ? "(request)" : Request.Trim()));
                text.AppendLine("Run: " + Started.ToString("g", System.Globalization.CultureInfo.CurrentCulture));
                text.AppendLine("References searched: " + (Documents.Count == 0 ? "(none)" : string.Join(", ", Documents)));
                text.AppendLine("Searches: " + _searches.Count + "    Passages found: " + _passages.Count);
                text.AppendLine();
                // Summary takes the same lock again inside this one; C# locks are re-entrant for
                // the same thread, so this does not block.
                text.AppendLine(Summary);
                text.AppendLine();

                if (ConsultOnly)
                {
                    text.AppendLine("CONSULTED (to plan the structure)");
                    text.AppendLine(new string('=', 60));
                    if (_passages.Count == 0) text.AppendLine("(none)");
                    foreach (var passage in _passages) AppendPassage(text, passage, full: false);
                    AppendSearches(text);
                    return text.ToString();
                }
                var used = UsedPassages();
                text.AppendLine("USED");
                text.AppendLine(new string('=', 60));
                if (used.Count == 0) text.AppendLine("(none recorded)");
                // Every id in these lists came through _byId in RecordUse, so the lookup below
                // always finds it.
                foreach (var u in _used.Where(u => u.Value.Count > 0))
                {
                    text.AppendLine();
                    text.AppendLine(TargetName(u.Key));
                    foreach (var id in u.Value) AppendPassage(text, _byId[id], full: true);
                }
                var usedIds = new HashSet<string>(used.Select(p => p.Id), StringComparer.OrdinalIgnoreCase);
                // Passages found but not recorded for any target, in discovery order.
                var notUsed = _passages.Where(p => !usedIds.Contains(p.Id)).ToList();
                text.AppendLine();
                text.AppendLine("ALSO FOUND, NOT USED");
                text.AppendLine(new string('=', 60));
                if (notUsed.Count == 0) text.AppendLine("(none)");
                foreach (var passage in notUsed) AppendPassage(text, passage, full: false);
                AppendSearches(text);
                return text.ToString();
            }
        }
    }

    private void AppendSearches(StringBuilder text)
    {
        text.AppendLine();
        text.AppendLine("SEARCHES");
        text.AppendLine(new string('=', 60));
        if (_searches.Count == 0) text.AppendLine("(none)");
        var n = 0;
        // Searches are numbered from 1, and each shows its ids or "nothing found".
        foreach (var s in _searches)
            text.AppendLine(++n + ". \"" + s.Item1 + "\" -> " + (s.Item2.Count == 0 ? "nothing found" : string.Join(", ", s.Item2)));
    }

    private static string PagesByDocument(IEnumerable<ReferencePassage> passages)
    {
        // Worked example: pages "12", "3", "iv", "3" for one manual give "Manual (pages 3, 12,
        // iv)": duplicates drop, numbers sort by value, and labels that are not numbers come last.
        return string.Join(", ", passages.GroupBy(p => p.Document ?? "Reference").Select(g =>
        {
            var pages = g.Select(p => p.Page).Where(p => !string.IsNullOrEmpty(p)).Distinct()
                .OrderBy(PageOrder, Comparer<int>.Default).ThenBy(p => p, StringComparer.Ordinal).ToList();
            return g.Key + (pages.Count == 0 ? string.Empty : pages.Count == 1 ? " (page " + pages[0] + ")" : " (pages " + string.Join(", ", pages) + ")");
        }));
    }

    private static void AppendPassage(StringBuilder text, ReferencePassage passage, bool full)
    {
        text.AppendLine("  [" + passage.Id + "] " + passage.Citation);
        var body = (passage.Text ?? string.Empty).Replace("\r\n", "\n").Trim();
        // Only the long form, used for recorded passages, shows the whole text; other passages
        // stop at 300 characters plus an ellipsis.
        if (!full && body.Length > 300) body = body.Substring(0, 300).TrimEnd() + "…";
        // Line endings are made uniform first, so each body line is indented by seven spaces under
        // its citation.
        foreach (var line in body.Split('\n')) text.AppendLine("       " + line);
        text.AppendLine();
    }

    private static string TargetName(string storyboardId)
    {
        if (string.IsNullOrEmpty(storyboardId)) return "The answer";
        string title = null;
        // Any failure while looking up the title is ignored, and the heading falls back to
        // "Storyboard" and the id.
        try { title = StateData.Lesson?.Storyboards?[storyboardId]?.Title; }
        catch (Exception) { }
        return string.IsNullOrWhiteSpace(title) ? "Storyboard " + storyboardId : "Storyboard \"" + title.Trim() + "\" (" + storyboardId + ")";
    }

    private static int PageOrder(string page)
    {
        int value;
        // Labels that do not parse as integers sort after all numbered pages, and ThenBy orders
        // them ordinally among themselves.
        return int.TryParse(page, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, out value) ? value : int.MaxValue;
    }

    /// <summary>
    /// Count(2, "search", "es") gives "2 searches" and Count(1, "time") gives "1 time".
    /// </summary>
    private static string Count(int n, string noun, string plural = "s") => n + " " + noun + (n == 1 ? string.Empty : plural);
}
