/*
 * Turns JSON records into readable text and answers structured knowledge queries over a list of
 * record objects. AuthoredText walks a JSON tree through Collect. It drops identifier fields,
 * GUIDs, data URIs, long base64-like strings and markup, and labels each kept value with its
 * nearest meaningful field name. Execute runs each query of a KnowledgePlan by scoping and
 * filtering the records, then counting, grouping, ranking through Search, or listing, and it
 * shapes returned rows with View. FormatFacts renders Execute's output as bullet text. Query words
 * and record text both pass through Terms, so they are normalized the same way.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.Help
{
    internal static class KnowledgeQueryEngine
    {
        /// <summary>
        /// Stop words that Terms drops; domain words such as lesson and project are included so
        /// naming them adds no search weight.
        /// </summary>
        private static readonly HashSet<string> Stop = new HashSet<string>("the and for with this that from into are was were how what where can does want about lesson storyboard project".Split(' '));

        /// <summary>
        /// Example: "HowManyQuizzes" becomes "how many quizzes", then the terms "many" and
        /// "quizze"; "how" is a stop word.
        /// </summary>
        private static string[] Terms(string text)
        {
            // Split at lowercase-to-uppercase transitions so camelCase words become separate terms.
            var expanded = Regex.Replace(text ?? "", "(?<=[a-z])(?=[A-Z])", " ").ToLowerInvariant();
            // The stop-word check runs before plural trimming, so "lessons" survives as "lesson"
            // while "lesson" itself is dropped; "class" is kept whole because of the "ss" rule,
            // and three-letter words are never trimmed.
            return Regex.Matches(expanded, "[a-z0-9]{2,}").Cast<Match>().Select(m => m.Value).Where(w => !Stop.Contains(w)).Select(w => w.Length > 3 && w.EndsWith("s") && !w.EndsWith("ss") ? w.Substring(0, w.Length - 1) : w).ToArray();
        }

        /// <summary>
        /// Each collected line is either "field: text" or bare text when no field name applies.
        /// </summary>
        internal static string AuthoredText(JToken token)
        {
            var values = new List<string>();
            Collect(token, values, 0);
            return string.Join("\n", values);
        }

        /// <summary>
        /// Depth is capped at 12, which also bounds recursion through JSON found inside strings;
        /// path carries the last informative property name down the tree.
        /// </summary>
        private static void Collect(JToken token, List<string> values, int depth, string path = "")
        {
            if (token == null || depth > 12)
                return;

            if (token is JObject obj)
            {
                foreach (var child in obj.Properties())
                {
                    // Identifiers, flags and authoring tags are not learner-facing
                    // content. Object-valued wrappers retain the field context.
                    if (new[] { "sbid", "lessonid", "documentid", "shortid", "classification" }.Contains(child.Name.ToLowerInvariant())) continue;
                    // Wrapper names keep the parent's path, so {"title":{"value":"Intro"}} yields
                    // "title: Intro".
                    var nextPath = new[] { "properties", "children", "value", "data" }.Contains(child.Name.ToLowerInvariant()) ? path : child.Name;
                    Collect(child.Value, values, depth + 1, nextPath);
                }
                return;
            }

            if (token is JArray arr)
            {
                foreach (var child in arr) Collect(child, values, depth + 1, path);
                return;
            }

            if (token.Type == JTokenType.String)
            {
                var text = (string)token;
                // Blank strings, GUIDs, data URIs and strings over 500 characters made only of
                // base64 characters and newlines are all skipped.
                if (string.IsNullOrWhiteSpace(text) || Guid.TryParse(text, out _) || text.StartsWith("data:", StringComparison.OrdinalIgnoreCase)
                    || (text.Length > 500 && Regex.IsMatch(text, @"\A[A-Za-z0-9+/=\r\n]+\z"))) return;
                if (text.TrimStart().StartsWith("{") || text.TrimStart().StartsWith("["))
                {
                    // JSON-looking strings are walked with the same path; if parsing fails, the
                    // catch falls through and the string is treated as plain text.
                    try { Collect(JToken.Parse(text), values, depth + 1, path); return; } catch (Newtonsoft.Json.JsonReaderException) { }
                }
                // Script and style blocks are removed together with their contents before general
                // tag stripping, otherwise their code would remain as text.
                text = Regex.Replace(text, @"<(script|style)\b[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                // Tags become spaces so adjacent words do not merge; entities are then decoded and
                // whitespace collapsed.
                text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", " ")); text = Regex.Replace(text, @"\s+", " ").Trim();
                if (text.Length > 0) { values.Add((path.Length > 0 ? path + ": " : "") + text); return; }
                return;
            }

            // Keep values and booleans; they are ordinary learner-authored content.
            if (token is JValue && token.Type != JTokenType.Null) values.Add(path + ": " + token);
        }

        /// <summary>
        /// Produces one result per query in plan order, plus the data note, and checks for
        /// cancellation before each query. A row lacking an is_current or is_selected flag is
        /// excluded from that scope, and an unrecognized scope matches no rows.
        /// </summary>
        internal static JObject Execute(KnowledgePlan plan, IList<JObject> records, string dataNote, CancellationToken token)
        {
            var results = new JArray();
            foreach (var query in plan.Queries)
            {
                token.ThrowIfCancellationRequested();
                var scopedRows = records.Where(r => (string)r["entity"] == query.Entity && (query.Scope == "project" || (query.Scope == "current_lesson" && (bool?)r["is_current"] == true) || (query.Scope == "selection" && (bool?)r["is_selected"] == true)));
                var rows = scopedRows.Where(r => query.Filters.All(f => Matches(r, f))).ToList();

                // matched_count counts filtered rows here; the search branch overwrites it with
                // the count of rows that scored above zero.
                var result = new JObject { ["query"] = query.ToJson(), ["matched_count"] = rows.Count };
                if (query.Operation == "count")
                {
                    if (query.GroupBy != "none")
                    {
                        // lesson_id is the stable grouping key; the title is only a
                        // display label and can repeat.
                        var field = query.GroupBy == "lesson" ? "lesson_id" : query.GroupBy;
                        // Rows with no value for the group field fall under "Unspecified". Groups
                        // are sorted by key, and lesson groups are labelled from the first row's
                        // title and identifier.
                        result["groups"] = new JArray(rows.GroupBy(r => (string)r[field] ?? "Unspecified").OrderBy(g => g.Key).Select(g => new JObject {
                            ["name"] = query.GroupBy == "lesson" ? (string)g.First()["lesson_title"] + " (" + (string)g.First()["lesson_identifier"] + ")" : g.Key, ["count"] = g.Count()
                        }));
                    }
                }
                else
                {
                    if (query.Operation == "search")
                    {
                        // Search terms are tokenized by the same Terms used on record text and
                        // deduplicated, so a phrase and its words contribute once each.
                        var words = query.SearchTerms.Values<string>().SelectMany(Terms).Distinct().ToArray();
                        var ranked = Search(rows, words).ToList();
                        var hits = ranked.Take(8).ToList();
                        // scope_count keeps the pre-ranking size, while only the top eight ranked
                        // rows are returned with excerpts.
                        result["scope_count"] = rows.Count; result["matched_count"] = ranked.Count;
                        result["matching_records"] = ranked.Count;
                        result["rows"] = new JArray(hits.Select(h => View(h.Item1, h.Item2, words)));
                        // Search is relevance ranking, not an exhaustive lesson review.
                        result["partial_content"] = true;
                        result["coverage"] = "Ranked excerpts from up to eight records. Not an exhaustive lesson review; record order is not lesson flow.";
                    }
                    else
                    {
                        // Listing skips excerpts, sorts by lesson title then title, and caps
                        // output at 40 rows; truncated lets FormatFacts report the cap.
                        result["rows"] = new JArray(rows.OrderBy(r => (string)r["lesson_title"]).ThenBy(r => (string)r["title"]).Take(40).Select(r => View(r, 0, new string[0], false)));
                        result["truncated"] = rows.Count > 40;
                    }
                }
                results.Add(result);
            }
            return new JObject { ["results"] = results, ["data_note"] = dataNote };
        }

        /// <summary>
        /// A missing field compares as an empty string; "equals" is a case-insensitive whole match,
        /// and any other match value means case-insensitive substring.
        /// </summary>
        private static bool Matches(JObject row, JToken filter)
        {
            var actual = (string)row[(string)filter["field"]] ?? "";
            var value = (string)filter["value"];
            return (string)filter["match"] == "equals" ? string.Equals(actual, value, StringComparison.OrdinalIgnoreCase) : actual.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private static IEnumerable<Tuple<JObject, double>> Search(List<JObject> rows, string[] words)
        {
            // BM25-style ranking: repeated words help on a logarithmic scale,
            // long records do not win merely by being long, and rare words
            // have more influence than common ones.
            var docs = rows.Select(r => new { Row = r, Words = Terms((string)r["content"]), Head = new HashSet<string>(Terms((string)r["title"] + " " + (string)r["identifier"] + " " + (string)r["lesson_title"])) }).ToList();
            // The average length has a floor of 1, so an empty row set or all-empty content cannot
            // cause a division by zero.
            var average = Math.Max(1, docs.Count == 0 ? 1 : docs.Average(d => d.Words.Length));
            // Title, identifier and lesson-title words count toward document frequency too. With
            // 10 docs, a word in 1 gives log(1+9.5/1.5)≈1.99; a word in all 10 gives
            // log(1+0.5/10.5)≈0.047.
            var idf = words.ToDictionary(w => w, w => { var df = docs.Count(d => d.Words.Contains(w) || d.Head.Contains(w)); return Math.Log(1 + ((docs.Count - df + 0.5) / (df + 0.5))); });
            // Rows scoring zero are dropped, and ties are ordered by title.
            return docs.Select(d =>
            {
                // With no search words every row scores 1 and selected rows score 2, so all rows
                // survive and selected ones rank first.
                double score = words.Length == 0 && (bool?)d.Row["is_selected"] == true ? 2 : words.Length == 0 ? 1 : 0;
                foreach (var word in words)
                {
                    // Saturating term frequency: one occurrence in a row of average length gives
                    // 2.2/(1+1.2)=1, and more occurrences approach 2.2. A match in the title,
                    // identifier or lesson title adds 2 before the idf weighting.
                    var tf = d.Words.Count(w => w == word); double score_tf = tf == 0 ? 0 : (tf * 2.2) / (tf + 1.2 * (0.25 + 0.75 * d.Words.Length / average));
                    score += idf[word] * (score_tf + (d.Head.Contains(word) ? 2 : 0));
                }
                return Tuple.Create(d.Row, score);
            }).Where(h => h.Item2 > 0).OrderByDescending(h => h.Item2).ThenBy(h => (string)h.Item1["title"]);
        }

        private static JObject View(JObject row, double score, string[] words, bool includeContent = true)
        {
            // The row is cloned so that removing content leaves the caller's record intact.
            var clone = (JObject)row.DeepClone();
            var content = (string)clone["content"] ?? ""; clone.Remove("content");
            if (includeContent)
            {
                var segments = new List<string>();
                const int size = 600, overlap = 150;
                // Content is split at newlines and after sentence-ending punctuation, and each
                // piece is cut into 600-character windows stepping 450. A 1000-character piece
                // gives windows at 0–600 and 450–1000.
                foreach (var paragraph in Regex.Split(content, @"\n|(?<=[.!?])\s+").Where(p => !string.IsNullOrWhiteSpace(p)))
                {
                    for (int start = 0; start < paragraph.Length; start += size - overlap)
                    {
                        segments.Add(paragraph.Substring(start, Math.Min(size, paragraph.Length - start)));
                        if (start + size >= paragraph.Length) break;
                    }
                }
                var evaluated = segments.Select((text, index) => new { text, index, score = words.Count(w => Terms(text).Contains(w)) }).ToList();
                // Without query words, or when no segment contains one, segments keep their
                // original order. Otherwise the segments containing the most distinct query words
                // come first, with ties broken by position.
                var ordered = words.Length == 0 || !evaluated.Any(p => p.score > 0)
                    ? evaluated.OrderBy(p => p.index)
                    : evaluated.Where(p => p.score > 0).OrderByDescending(p => p.score).ThenBy(p => p.index);
                // The best three are put back in content order before joining, then capped at 1400
                // characters.
                var chosen = ordered.Take(3).OrderBy(p => p.index).ToList();
                var combined = string.Join("\n", chosen.Select(p => p.text));
                clone["excerpt"] = combined.Substring(0, Math.Min(1400, combined.Length));
                clone["excerpt_truncated"] = content.Length > ((string)clone["excerpt"]).Length;
            }
            return clone;
        }

        /// <summary>
        /// Expects the shape Execute returns. Each result becomes a header line "Entity in scope
        /// (filters): count", followed by group or row bullets and a blank line; the data note
        /// comes last.
        /// </summary>
        internal static string FormatFacts(JObject data)
        {
            var lines = new List<string>();
            foreach (var result in (JArray)data["results"])
            {
                var query = result["query"];
                var where = (string)query["scope"] == "project" ? "project" : (string)query["scope"] == "current_lesson" ? "current lesson" : "selected storyboard";
                var scope = char.ToUpperInvariant(((string)query["entity"])[0]) + ((string)query["entity"]).Substring(1) + " in " + where;
                var filters = (JArray)query["filters"]; if (filters.Count > 0) scope += " (" + string.Join(", ", filters.Select(f => (string)f["field"] + " " + (string)f["match"] + " '" + (string)f["value"] + "'")) + ")";
                lines.Add(scope + ": " + ((int)result["matched_count"]));
                var groups = result["groups"] as JArray; if (groups != null) lines.AddRange(groups.Select(g => "• " + (string)g["name"] + ": " + (int)g["count"]));
                var rows = result["rows"] as JArray;
                if (rows != null)
                {
                    // Storyboard rows also show lesson title, type and category, and selected rows
                    // are tagged.
                    lines.AddRange(rows.Select(r => "• " + (string)r["title"] + (string.IsNullOrWhiteSpace((string)r["identifier"]) ? "" : " (" + (string)r["identifier"] + ")") + ((string)r["entity"] == "storyboards" ? " — " + (string)r["lesson_title"] + ", " + (string)r["type"] + ", " + (string)r["category"] : "") + ((bool?)r["is_selected"] == true ? " [selected]" : "")));
                    if ((bool?)result["truncated"] == true) lines.Add("Showing the first " + rows.Count + " of " + ((int)result["matched_count"]) + " matches.");
                }
                lines.Add("");
            }
            lines.Add((string)data["data_note"]);
            return string.Join("\n", lines).Trim();
        }
    }
}
