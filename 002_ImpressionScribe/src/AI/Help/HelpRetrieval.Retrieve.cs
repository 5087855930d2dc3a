using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI.Help {
    static partial class HelpRetrieval {
        /// <summary>
        /// Ranks the help topics listed in helpFolder/topics/topics.json ([{ "id", "title", "file" }], file relative to
        /// the topics folder, "id.html" when absent) against the query, best first. Each passage (a heading's text or a
        /// table row) is scored by its terms (BM25), its topic title and its section heading; a topic is as good as its
        /// best passage, whose text leads the reference.
        /// </summary>
        internal static List<HelpReference> Retrieve(string helpFolder, string query) {
            string folder = Path.Combine(helpFolder, "topics");
            var terms = Terms(query ?? "").Distinct().ToArray();
            var asked = Operations.Where(o => Regex.IsMatch(query ?? "", o.Value, RegexOptions.IgnoreCase)).Select(o => o.Value).ToList();
            var passages = new List<Passage>();
            foreach (JObject topic in JArray.Parse(File.ReadAllText(Path.Combine(folder, "topics.json")))) {
                string id = (string)topic["id"], title = (string)topic["title"] ?? id, path = Path.Combine(folder, (string)topic["file"] ?? id + ".html");
                if (string.IsNullOrEmpty(id) || !File.Exists(path)) continue;
                var parts = Parse(File.ReadAllText(path));
                string full = string.Join("\n", parts.Select(p => p.Item1.Length > 0 ? p.Item1 + ": " + p.Item2 : p.Item2));
                foreach (var part in parts) {
                    var words = Terms(part.Item1 + " " + part.Item2);
                    passages.Add(new Passage { Id = id, Title = title, Section = part.Item1, Body = part.Item2, Full = full, Text = part.Item1.Length > 0 ? part.Item1 + ": " + part.Item2 : part.Item2, Words = words,
                        Head = TitleTerms(title), Boost = TitleTerms(part.Item1), Counts = words.GroupBy(w => w).ToDictionary(g => g.Key, g => g.Count()),
                        HasSteps = Regex.IsMatch(part.Item2, @"(?:^|\s)(?:1[.)]|step 1\b|first,)", RegexOptions.IgnoreCase),
                        Supported = asked.Count == 0 || asked.Any(pattern => Regex.IsMatch(title + " " + part.Item1 + " " + part.Item2, pattern, RegexOptions.IgnoreCase)) });
                }
            }
            if (passages.Count == 0 || terms.Length == 0) return new List<HelpReference>();
            double averageLength = passages.Average(p => p.Words.Length);
            foreach (var passage in passages) {
                foreach (var term in terms) {
                    int documents = passages.Count(p => p.Counts.ContainsKey(term));
                    if (documents == 0) continue;
                    double idf = Math.Log(1 + (passages.Count - documents + 0.5) / (documents + 0.5));
                    passage.Counts.TryGetValue(term, out int count);
                    passage.Score += idf * count * 2.2 / (count + 1.2 * (0.25 + 0.75 * passage.Words.Length / Math.Max(1, averageLength)));
                    if (passage.Head.Contains(term)) passage.Score += 2 * idf;
                    if (passage.Boost.Contains(term)) passage.Score += idf;
                }
                // A how-to question prefers passages with steps, and passages about the asked operation.
                if (asked.Count > 0 && passage.HasSteps) passage.Score *= 1.2;
                if (!passage.Supported) passage.Score *= 0.5;
            }
            return passages.Where(p => p.Score > 0).GroupBy(p => p.Id).Select(g => g.OrderByDescending(p => p.Score).First()).OrderByDescending(p => p.Score)
                .Select(p => new HelpReference { Id = p.Id, Title = p.Title, Score = p.Score, Complete = p.Full.Length <= 6500,
                    Text = p.Full.Length <= 6500 ? p.Full : p.Text + "\n" + p.Full.Replace(p.Text, "") }).ToList();
        }
    }
}
