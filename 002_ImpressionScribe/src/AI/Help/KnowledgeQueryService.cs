/*
 * Turns a JSON plan written by an agent into typed KnowledgePlan and KnowledgeQuery objects, then
 * checks that plan against the user's question. Schema describes a closed grammar in which every
 * listed property is required and no others are allowed. Parse re-checks those rules by hand on
 * the received JObject and throws InvalidDataException at the first violation. It also enforces
 * combination rules that the schema does not express. CheckGrounding must run after Parse, because
 * it relies on Filters holding validated JObjects; it returns a correction message, or null when
 * every filter is grounded.
 */
#region Using Directives

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;

#endregion

namespace ImpressionScribe.AI.Help
{
    /// <summary>One validated, agent-interpreted lesson or storyboard query.</summary>
    internal sealed class KnowledgeQuery
    {
        public string Entity, Scope, Operation, GroupBy;
        public JArray Filters, SearchTerms;
        /// <summary>
        /// Filters must be non-null here; Parse guarantees that for every query it builds.
        /// </summary>
        public bool NeedsContent => Operation == "search" || Filters.Any(f => (string)f["field"] == "content");
        /// <summary>
        /// Filters and search terms are deep-cloned so that edits to the returned JSON cannot
        /// change this query.
        /// </summary>
        public JObject ToJson() => new JObject {
            ["entity"] = Entity, ["scope"] = Scope, ["operation"] = Operation, ["group_by"] = GroupBy,
            ["filters"] = Filters.DeepClone(), ["search_terms"] = SearchTerms.DeepClone()
        };
    }

    /// <summary>
    /// Represents the source and zero-to-three agent-derived data queries chosen
    /// for a request. The plan is case-sensitively validated against a closed
    /// JSON grammar, and its filter values can be checked against the words of
    /// the request.
    /// </summary>
    internal sealed class KnowledgePlan
    {
        public string Source, Intent, HelpQuery;
        /// <summary>
        /// Both lists start empty, so a plan with no template_ids or no queries still exposes
        /// non-null lists.
        /// </summary>
        public List<string> TemplateIds = new List<string>();
        public List<KnowledgeQuery> Queries = new List<KnowledgeQuery>();

        private static JObject Choice(params string[] values) => new JObject { ["type"] = "string", ["enum"] = new JArray(values) };
        /// <summary>
        /// Every supplied property becomes required and no extra properties are permitted, giving a
        /// strict, closed object shape.
        /// </summary>
        private static JObject ObjectSchema(JObject properties) => new JObject {
            ["type"] = "object", ["properties"] = properties,
            ["required"] = new JArray(properties.Properties().Select(p => p.Name)), ["additionalProperties"] = false };
        /// <summary>
        /// A fresh schema tree is built on each access, so callers may modify the result without
        /// side effects.
        /// </summary>
        internal static JObject Schema => ObjectSchema(new JObject {
            ["intent"] = new JObject { ["type"] = "string", ["maxLength"] = 300 },
            ["source"] = Choice("help", "templates", "application", "media", "unsupported"),
            ["template_ids"] = new JObject { ["type"] = "array", ["maxItems"] = 3,
                ["items"] = new JObject { ["type"] = "string", ["pattern"] = "^T[1-9][0-9]*$" } },
            ["help_query"] = new JObject { ["type"] = "string", ["maxLength"] = 200 },
            ["queries"] = new JObject { ["type"] = "array", ["maxItems"] = 3, ["items"] = ObjectSchema(new JObject {
                ["entity"] = Choice("lessons", "storyboards"), ["scope"] = Choice("project", "current_lesson", "selection"),
                ["operation"] = Choice("count", "list", "search"), ["group_by"] = Choice("none", "lesson", "type", "category"),
                ["filters"] = new JObject { ["type"] = "array", ["maxItems"] = 4, ["items"] = ObjectSchema(new JObject {
                    ["field"] = Choice("title", "identifier", "lesson_title", "type", "category", "content"),
                    ["match"] = Choice("equals", "contains"),
                    ["value"] = new JObject { ["type"] = "string", ["maxLength"] = 200 } }) },
                ["search_terms"] = new JObject { ["type"] = "array", ["maxItems"] = 8, ["items"] = new JObject { ["type"] = "string", ["maxLength"] = 80 } } })
            }
        });

        internal static KnowledgePlan Parse(JObject json)
        {
            // Property names are compared case-sensitively, so "Source" counts as unknown and is
            // rejected.
            if (json == null || json.Properties().Any(p => p.Name != "intent" && p.Name != "source" && p.Name != "queries" && p.Name != "template_ids" && p.Name != "help_query")) throw new InvalidDataException("Invalid information request.");
            if (json["intent"] != null && (json["intent"].Type != JTokenType.String || ((string)json["intent"]).Length > 300)) throw new InvalidDataException("Invalid query interpretation.");
            var source = (string)json["source"];
            if (!new[] { "help", "templates", "application", "media", "unsupported" }.Contains(source)) throw new InvalidDataException("Unsupported information source.");
            var rawQueries = json["queries"] as JArray;
            // Queries must be present exactly when the source is "application". Source "help" with
            // one query throws, and "application" with an empty array also throws.
            if (rawQueries == null || rawQueries.Count > 3 || (source == "application") != (rawQueries.Count > 0)) throw new InvalidDataException("Invalid query plan.");
            var plan = new KnowledgePlan { Source = source, Intent = (string)json["intent"] };
            if (json["help_query"] != null) { if (json["help_query"].Type != JTokenType.String || ((string)json["help_query"]).Length > 200) throw new InvalidDataException("Invalid help search phrase."); plan.HelpQuery = (string)json["help_query"]; }
            if (json["template_ids"] != null) {
                var ids = json["template_ids"] as JArray;
                // The pattern needs "T" followed by a non-zero digit, so "T1" and "T12" pass while
                // "T0" and "T01" fail.
                if (ids == null || ids.Count > 3 || ids.Any(id => id.Type != JTokenType.String || !Regex.IsMatch((string)id, "^T[1-9][0-9]*$"))) throw new InvalidDataException("Invalid storyboard definition selection.");
                // The three-item limit is checked before deduplication, so ["T2","T2"] passes and
                // becomes ["T2"].
                plan.TemplateIds = ids.Values<string>().Distinct().ToList();
            }
            foreach (var raw in rawQueries)
            {
                var q = raw as JObject; var allowed = new[] { "entity", "scope", "operation", "group_by", "filters", "search_terms" };
                if (q == null || q.Properties().Any(p => !allowed.Contains(p.Name))) throw new InvalidDataException("Invalid query fields.");
                // A missing property reads as null, and null then fails the membership checks
                // below.
                var query = new KnowledgeQuery { Entity = (string)q["entity"], Scope = (string)q["scope"], Operation = (string)q["operation"], GroupBy = (string)q["group_by"], Filters = q["filters"] as JArray, SearchTerms = q["search_terms"] as JArray };
                // Grouping is allowed only with count. Lessons cannot use the selection scope or
                // group by category, because categories are checked only for storyboards.
                if (!new[] { "lessons", "storyboards" }.Contains(query.Entity) || !new[] { "project", "current_lesson", "selection" }.Contains(query.Scope)
                    || !new[] { "count", "list", "search" }.Contains(query.Operation)
                    || !new[] { "none", "lesson", "type", "category" }.Contains(query.GroupBy) || (query.GroupBy != "none" && query.Operation != "count")
                    || (query.Entity == "lessons" && (query.Scope == "selection" || query.GroupBy == "category")) || query.Filters == null || query.Filters.Count > 4 || query.SearchTerms == null || query.SearchTerms.Count > 8) throw new InvalidDataException("Unsupported query combination.");
                // Each filter may hold only field, match and value. The value must be a non-blank
                // string of at most 200 characters, and lessons cannot be filtered by category.
                foreach (var rawFilter in query.Filters) { var f = rawFilter as JObject; if (f == null || f.Properties().Any(p => !new[] { "field", "match", "value" }.Contains(p.Name)) || !new[] { "title", "identifier", "lesson_title", "type", "category", "content" }.Contains((string)f["field"]) || !new[] { "equals", "contains" }.Contains((string)f["match"]) || f["value"]?.Type != JTokenType.String || string.IsNullOrWhiteSpace((string)f["value"]) || ((string)f["value"]).Length > 200 || (query.Entity == "lessons" && (string)f["field"] == "category")) throw new InvalidDataException("Unsupported query filter."); }
                if (query.SearchTerms.Any(t => t.Type != JTokenType.String || string.IsNullOrWhiteSpace((string)t) || ((string)t).Length > 80)) throw new InvalidDataException("Invalid search terms.");
                // The message is phrased as an instruction, which lets it be sent back to the
                // planner as a correction.
                if (query.Operation != "search" && query.SearchTerms.Count != 0) throw new InvalidDataException("Count/list queries cannot use search_terms. Express requested restrictions as filters instead.");
                plan.Queries.Add(query);
            }
            return plan;
        }

        /// <summary>
        /// Code-verifies that the planner did not add constraints not stated by the
        /// user. Values must be alphanumeric tokens in the user's request, and
        /// relative scope words must remain scope-based rather than title filters.
        /// </summary>
        internal string CheckGrounding(string question)
        {
            // The question's normalized words form the vocabulary that every filter value must
            // come from.
            var questionWords = new HashSet<string>(GroundWords(question));
            foreach (var query in Queries)
            {
                // The direct JObject cast holds because Parse rejected any filter that was not an
                // object.
                foreach (JObject f in query.Filters)
                {
                    var value = (string)f["value"];
                    // For "how many storyboards about fractions", the value "Fractions" normalizes
                    // to "fraction" and passes, while "Decimals" gives "decimal" and fails. A
                    // value with no letters or digits yields no words and passes this check.
                    if (GroundWords(value).Any(w => !questionWords.Contains(w))) return "A filter value was not requested in the question: " + value + ". Remove assumed or example-derived filters.";
                    // Only project scope may name a lesson by title.
                    if ((string)f["field"] == "lesson_title" && query.Scope != "project") return "Current lesson and selection already resolve the lesson. Do not add a lesson_title filter to those scopes.";
                    // The whole value is compared case-insensitively, so "This" is caught but
                    // "this lesson" is not.
                    if (new[] { "current", "open", "selected", "selection", "this", "current_lesson" }.Contains(value.ToLowerInvariant())) return "Relative scope words are not literal titles. Resolve them through scope, not a title filter.";
                }
            }
            // Null signals that every filter of every query is grounded in the question.
            return null;
        }
        /// <summary>
        /// Lowercases the text, takes runs of ASCII letters and digits, and drops a trailing "s"
        /// from words longer than three letters unless they end in "ss". "Lessons" becomes
        /// "lesson", while "class" and "bus" stay unchanged. Null text yields no words.
        /// </summary>
        private static IEnumerable<string> GroundWords(string text) => Regex.Matches((text ?? "").ToLowerInvariant(), "[a-z0-9]+").Cast<System.Text.RegularExpressions.Match>().Select(m => m.Value).Select(w => w.Length > 3 && w.EndsWith("s") && !w.EndsWith("ss") ? w.Substring(0, w.Length - 1) : w);
    }
}
