using System;
using System.Collections.Generic;
using System.Linq;

namespace ImpressionScribe.AI
{
    public static class TextDeduplicator
    {
        /// <summary>
        /// Removes duplicate or near-duplicate paragraphs.
        /// </summary>
        /// <param name="input">The text containing paragraphs.</param>
        /// <param name="fuzzyThreshold">Similarity percentage (0-100) required to count as a fuzzy duplicate.</param>
        public static string DeduplicateByParagraph(string input, int fuzzyThreshold = 90)
        {
            // 1. Split by double newlines (standard paragraph separator) and trim empty entries
            var rawParagraphs = input.Split(new[] { "\r\n\r\n", "\n\n" }, StringSplitOptions.RemoveEmptyEntries)
                                     .Select(p => p.Trim())
                                     .ToList();

            var uniqueParagraphs = new List<string>();
            // Holds the same strings as uniqueParagraphs, giving O(1) checks for exact repeats
            // before the costlier fuzzy scan.
            var seenParagraphs = new HashSet<string>(StringComparer.Ordinal);

            foreach (var paragraph in rawParagraphs)
            {
                // Skip exact duplicates instantly
                if (seenParagraphs.Contains(paragraph))
                    continue;

                // 2. Check against previously saved paragraphs for near-duplicates
                bool isDuplicateOrSubset = uniqueParagraphs.Any(existing =>
                    GetSimilarityScore(existing, paragraph) >= fuzzyThreshold
                );

                if (!isDuplicateOrSubset)
                {
                    uniqueParagraphs.Add(paragraph);
                    seenParagraphs.Add(paragraph);
                }
            }

            // 3. Reconstruct the cleaned text
            return string.Join("\n\n", uniqueParagraphs);
        }

        /// <summary>
        /// Calculates similarity percentage using Levenshtein Distance.
        /// Formula: 1.0 - (Distance / MaxLength)
        /// </summary>
        private static int GetSimilarityScore(string s1, string s2)
        {
            int distance = LevenshteinDistance(s1, s2);
            int maxLen = System.Math.Max(s1.Length, s2.Length);

            if (maxLen == 0) return 100;

            // Convert distance into a 0-100 similarity score
            double similarity = 1.0 - ((double)distance / maxLen);
            // Truncates, so 89.9 scores 89. Example: distance 9 over max length 100 gives 91,
            // which passes the default threshold of 90. A threshold of 0 or below drops every
            // paragraph after the first.
            return (int)(similarity * 100);
        }

        private static int LevenshteinDistance(string s, string t)
        {
            int[,] d = new int[s.Length + 1, t.Length + 1];

            for (int i = 0; i <= s.Length; i++) d[i, 0] = i;
            for (int j = 0; j <= t.Length; j++) d[0, j] = j;

            for (int i = 1; i <= s.Length; i++)
            {
                for (int j = 1; j <= t.Length; j++)
                {
                    int cost = (s[i - 1] == t[j - 1]) ? 0 : 1;
                    d[i, j] = System.Math.Min(
                        System.Math.Min(d[i - 1, j] + 1, d[i, j - 1] + 1),
                        d[i - 1, j - 1] + cost
                    );
                }
            }
            return d[s.Length, t.Length];
        }
    }
}
