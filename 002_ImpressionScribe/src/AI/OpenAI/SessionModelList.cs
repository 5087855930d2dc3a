/*
 * Fills one shared, session-wide list of model IDs from the OpenAI models endpoint. It keeps only
 * undated GPT IDs with major version 5 or later that contain none of a set of non-chat keywords,
 * and it hides pro-tier IDs unless a project setting allows them. The remaining IDs are
 * de-duplicated ignoring case and ordered by a numeric score built from version, size tag and name
 * length. Once a call has filled Models, later calls return early while the list is non-empty.
 */
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using OpenAI;
using OpenAI.Models; // for OpenAIModel

namespace ImpressionScribe.AI.OpenAI
{
    public static class SessionModelList
    {
        // Session-wide list backing all pickers
        public static ObservableCollection<string> Models { get; } = new();

        /// <summary>
        /// Guards only the emptiness check at the start of InitializeAsync.
        /// </summary>
        private static readonly object _gate = new();

        // Accept "gpt-<major>" or "gpt-<major>.<minor>" with optional tags such as "-mini" or "-pro".
        private static readonly Regex Include = new(
            @"^gpt-(\d+)(?:\.(\d+))?(?:[-\w\.]+)?$",
            RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Matched as a substring anywhere in the ID, ignoring case, so any ID containing one of
        /// these fragments is dropped.
        /// </summary>
        private static readonly Regex Exclude = new(
            @"(codex|whisper|audio|speech|tts|transcrib|dall|search|image|img|embed|embedding|moderation|realtime|preview|experimental|test|spec)",
            RegexOptions.IgnoreCase | RegexOptions.Compiled);
        /// <summary>
        /// Needs a word boundary or the end after -pro, so the match fails when -pro is directly
        /// followed by a letter, digit or underscore.
        /// </summary>
        private static readonly Regex ProSuffix = new(@"-pro(\b|$)", RegexOptions.IgnoreCase | RegexOptions.Compiled);
        private static readonly Regex HasDateSuffix = new(@"-(?:19|20)\d{2}-\d{2}-\d{2}\b", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        public static async Task InitializeAsync(OpenAIClient root, CancellationToken ct)
        {
            if (root is null) throw new ArgumentNullException(nameof(root));
            // A non-empty list means an earlier call finished, so no request is made again.
            lock (_gate) { if (Models.Count > 0) return; }

            // If project settings or the AI_UseProModels value are missing, pro-tier IDs are
            // hidden.
            bool allowProModels = ProjectProperties.General?.GetBoolean("AI_UseProModels", false) ?? false;
            Console.WriteLine(allowProModels);

            var client = root.GetOpenAIModelClient();

            var page = await client.GetModelsAsync(ct);

            var raw = page.Value.ToList();

            // A null Id becomes an empty string here and is removed by the first filter below.
            var allIds = raw.Select(m => m.Id != null ? m.Id : string.Empty);

            // Include runs before the version check, so TryParseGptVersion only sees IDs it can
            // parse. For example, gpt-5.1-mini passes, while gpt-4.1 fails the major >= 5 test.
            var filtered =
                allIds.Where(id => !string.IsNullOrWhiteSpace(id))                     // drop null/whitespace
                      .Where(id => Include.IsMatch(id))                                // only gpt-<major>[.<minor>] with optional tags
                      .Where(id => { int maj, min; return TryParseGptVersion(id, out maj, out min) && maj >= 5; }) // GPT-5 and later only
                      .Where(id => !Exclude.IsMatch(id))                               // drop non-chat modalities
                      .Where(id => !HasDateSuffix.IsMatch(id))                         // drop dated snapshots (e.g., -2025-06-13)
                      .Where(id => allowProModels || !ProSuffix.IsMatch(id))          // optionally hide pro-tier models
                      .Distinct(StringComparer.OrdinalIgnoreCase)
                      .OrderByDescending(id => RankScore(id))
                      .ThenBy(id => id, StringComparer.OrdinalIgnoreCase);

            var result = filtered.ToList();

            // Clearing and then adding raises one Reset and one Add event per ID on the
            // ObservableCollection, on whichever thread resumes after the await.
            Models.Clear();
            foreach (var id in result)
                Models.Add(id);
        }

        private static bool TryParseGptVersion(string id, out int major, out int minor)
        {
            major = 0;
            minor = 0;
            if (string.IsNullOrWhiteSpace(id))
                return false;

            var match = Include.Match(id);
            if (!match.Success)
                return false;

            // Overflowing digits make this parse fail, so the ID is rejected; a minor part that
            // does not parse leaves minor at 0.
            if (!int.TryParse(match.Groups[1].Value, out major)) 
                return false; // defensive

            if (match.Groups[2].Success)
                int.TryParse(match.Groups[2].Value, out minor);

            return true;
        }

        // Higher = preferred (pro > default > mini > nano)
        private static int SizeRank(string id)
        {
            // These are plain substring checks in this order, so an ID containing both -pro and
            // -mini ranks as pro.
            var lower = (id ?? string.Empty).ToLowerInvariant();
            if (lower.Contains("-pro")) return 30;
            if (lower.Contains("-mini")) return 20;
            if (lower.Contains("-nano")) return 10;
            return 25; // default
        }

        private static long RankScore(string id)
        {
            if (!TryParseGptVersion(id, out var major, out var minor)) return long.MinValue; // unusable/negative
            // The weights put major above minor above size, and subtracting the length favours
            // shorter names at equal rank. For example, gpt-5.1-mini scores 5,000,000 + 10,000 +
            // 2,000 - 12 = 5,011,988, and gpt-5 scores 5,000,000 + 0 + 2,500 - 5 = 5,002,495, so
            // gpt-5.1-mini is listed first.
            return major * 1_000_000L + minor * 10_000L + SizeRank(id) * 100L - (id ?? string.Empty).Length;
        }
    }
}
