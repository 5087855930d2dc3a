/*
 * Turns help-article HTML into heading-tagged text passages and query text into search terms, and
 * maps a cited article to an in-app navigation link. Parse removes scripts and styles, then cuts
 * the page at every heading and table-row tag, labelling each text chunk with the heading trail in
 * force before it. Terms and TitleTerms reduce text to lowercase word stems without stop words.
 * HelpNavigationLinks reads only the first source's Id to pick at most one catalog link for a
 * HelpAnswer.
 */
using ICSharpCode.AvalonEdit.CodeCompletion;
using Newtonsoft.Json.Linq;
using OpenAI.Responses;
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Security.Policy;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Windows.Controls;

namespace ImpressionScribe.AI.Help {
    sealed class HelpReference { public string Id, Title, Text; public double Score; public bool Complete; }
    static partial class HelpRetrieval {
        static string[] Terms(string text) => Regex.Matches(text.ToLowerInvariant(), "[a-z0-9]+").Cast<Match>().Select(m => m.Value).Where(w => !Stop.Contains(w)).Select(w => w.Length > 3 && w.EndsWith("s") && !w.EndsWith("ss") && !w.EndsWith("us") && !w.EndsWith("is") ? w.Substring(0, w.Length - 1) : w).ToArray();
        /// <summary>
        /// Strips only one leading phrase, case-insensitively, so "Working with Layers" yields
        /// {"layer"}.
        /// </summary>
        static HashSet<string> TitleTerms(string title) => new HashSet<string>(Terms(Regex.Replace(title, @"^(?:working with|using|introduction to|overview of|understanding)\s+", "", RegexOptions.IgnoreCase)));
        /// <summary>
        /// Tags become spaces before entities are decoded, so decoded text such as
        /// "&amp;lt;b&amp;gt;" survives as literal text and adjacent cells do not run together.
        /// </summary>
        static string Plain(string html) => Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(html, @"<[^>]*>", " ")), @"\s+", " ").Trim();
        static List<Tuple<string, string>> Parse(string html) {
            // The backreference makes the closing tag match the opening one, so script and style
            // contents never become passage text.
            html = Regex.Replace(html, @"<(script|style)\b[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            // The heading map is keyed by level and sorted, so joining its values always reads
            // from outermost to innermost heading.
            var result = new List<Tuple<string, string>>(); var headings = new SortedDictionary<int, string>(); int start = 0;
            foreach (Match match in Regex.Matches(html, @"<h([1-6])\b[^>]*>(.*?)</h\1\s*>|</?tr\b[^>]*>", RegexOptions.IgnoreCase | RegexOptions.Singleline)) {
                // Text before a boundary belongs to the headings in effect before that boundary;
                // whitespace-only chunks are dropped.
                string body = Plain(html.Substring(start, match.Index - start)); if (body.Length > 0) result.Add(Tuple.Create(string.Join(" > ", headings.Values), body));
                // A new heading removes its own level and every deeper one: with h1 "A", h2 "B",
                // h3 "C", a new h2 "D" leaves the trail "A > D".
                if (match.Groups[1].Success) { int level = int.Parse(match.Groups[1].Value); foreach (int old in headings.Keys.Where(k => k >= level).ToArray()) headings.Remove(old); headings[level] = Plain(match.Groups[2].Value); }
                start = match.Index + match.Length;
            }
            // Text after the last boundary is kept under the final heading trail.
            string tail = Plain(html.Substring(start)); if (tail.Length > 0) result.Add(Tuple.Create(string.Join(" > ", headings.Values), tail));
            return result;
        }
        /// <summary>
        /// Includes the product's own name words so they never count as search terms.
        /// </summary>
        static readonly HashSet<string> Stop = new HashSet<string>("a an the i want to how do can does is it in on of for my with and or me please scribe impression what where when why which who are was were be tell about explain define".Split(' '));
        /// <summary>
        /// Each operation maps to a whole-word pattern of its inflections; "enable" also accepts
        /// forms of "add".
        /// </summary>
        static readonly Dictionary<string, string> Operations = new Dictionary<string, string> { ["create"] = @"\bcreat(?:e|es|ing|ion)\b", ["open"] = @"\bopen(?:s|ing)?\b", ["edit"] = @"\bedit(?:s|ing)?\b", ["add"] = @"\badd(?:s|ing)?\b", ["enable"] = @"\b(?:enabl(?:e|es|ing)|add(?:s|ing)?)\b", ["import"] = @"\bimport(?:s|ing)?\b", ["remove"] = @"\bremov(?:e|es|ing)\b" };
        sealed class Passage { public string Id, Title, Text, Full, Section, Body; public string[] Words; public HashSet<string> Head, Boost; public Dictionary<string, int> Counts; public bool HasSteps, Supported; public double Score; }
    }
    internal sealed class HelpNavigationLink {
        internal readonly string Label, ToolTip, Tool, Target;
        internal HelpNavigationLink(string label, string toolTip, string tool, string target) { Label = label; ToolTip = toolTip; Tool = tool; Target = target; }
        internal ScribeActionRequest CreateRequest() => new ScribeActionRequest { Tool = Tool, Target = Target, Name = "" };
    }
    /// <summary>Author-supplied destinations answerable from this article alone.</summary>
    internal static class HelpNavigationLinks {
        /// <summary>
        /// The tooltip falls back to the label when none is given.
        /// </summary>
        private static HelpNavigationLink Link(string label, string tool, string target, string toolTip = null) => new HelpNavigationLink(label, toolTip ?? label, tool, target);
        internal static List<HelpNavigationLink> ForSources(IEnumerable<HelpReference> sources) {
            // Null or empty sources, or an Id missing from the catalog, produce an empty list.
            var sourceId = sources?.FirstOrDefault()?.Id;
            return sourceId != null && Catalog.TryGetValue(sourceId, out var link) ? new List<HelpNavigationLink> { link } : new List<HelpNavigationLink>();
        }
        /// <summary>
        /// Keys are matched by exact, case-sensitive Id, and several articles can share the same
        /// destination.
        /// </summary>
        private static readonly Dictionary<string, HelpNavigationLink> Catalog = new Dictionary<string, HelpNavigationLink> {
            ["lesson-new"] = Link("Open New Lesson", "open_course_editor", "new_lesson", "Open the Course Editor to choose a location and add a lesson."),
            ["course-editor"] = Link("Open Course Editor", "open_course_editor", "course_editor"),
            ["project-create"] = Link("Open New Project", "navigate_backstage", "new_project"), ["project-open"] = Link("Open Project", "navigate_backstage", "open_project"),
            ["canvas-overview"] = Link("Open Canvas Editor", "open_editor", "canvas"), ["editor-overview"] = Link("Open Storyboard Editor", "open_editor", "storyboard"), ["editor-common"] = Link("Open Storyboard Editor", "open_editor", "storyboard"), ["editor-specific"] = Link("Open Storyboard Editor", "open_editor", "storyboard"),
            ["project-settings-overview"] = Link("Open Project Settings", "open_project_settings", "general"), ["project-settings-general"] = Link("Open General Settings", "open_project_settings", "general"), ["project-settings-viewer"] = Link("Open Viewer Settings", "open_project_settings", "viewer"), ["project-settings-storyboard-types"] = Link("Open Storyboard Types Settings", "open_project_settings", "storyboard_types"), ["project-settings-media-text"] = Link("Open Media & Text Settings", "open_project_settings", "media_text"), ["project-settings-package"] = Link("Open Package Settings", "open_project_settings", "package"), ["project-settings-classification"] = Link("Open Classification Settings", "open_project_settings", "classification") };
    }
    internal sealed class HelpAnswer {
        public string Text;
        public List<string> ApplicationSources = new List<string>(), ProjectSources = new List<string>();
        public List<HelpReference> Sources; public JObject MediaLocation; public bool Truncated;
        internal List<HelpNavigationLink> NavigationLinks = new List<HelpNavigationLink>();
    }
}
