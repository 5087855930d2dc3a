using System;
using System.Linq;
using System.Text.RegularExpressions;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Confirms that a model-returned "quote" really exists in the passage it points at. Pure and
    /// unit-testable: no network, no app state. This is how a genuine finding is told from a
    /// fabricated one: a contiguous, punctuation-forgiving run of the quote must sit in the
    /// passage, rather than scanning for an arbitrary substring that would let a one-word quote
    /// "verify" anywhere.
    /// <para>
    /// A two-word quote verifies outside that only when it is a whole table cell. A quote of three
    /// or more words may also verify when its words appear in the passage in order, so that a
    /// copy spanning a table row's pipe separators ("No | Major public-health threat") is still
    /// found. The gap between adjacent words is capped so quotes from different paragraphs cannot
    /// stitch together into something the source never said.
    /// </para>
    /// </summary>
    public static class FactCheckVerification
    {
        /// <summary>Words allowed between two adjacent quote words before it stops counting as "the same passage".</summary>
        private const int MaxWordGap = 25;

        /// <summary>
        /// True when the quote can plausibly be located in the passage: first tries a normalised,
        /// punctuation-forgiving contiguous match (the standard case), then falls back to a whole
        /// table cell for two words, or the quote's words appearing in the passage in order.
        /// </summary>
        public static bool QuoteFound(string quote, string passage)
        {
            // A quote that fails LongEnough can still pass below when it is a whole table cell.
            if (QuoteFoundContiguous(quote, passage))
                return true;

            string[] q = Words(quote);
            // A two-word quote is never tried for in-order words; only the exact-cell check
            // applies to it.
            if (q.Length == 2)
                return IsWholeTableCell(q, passage);

            // One-word quotes that fail the contiguous match always return false here.
            return q.Length >= 3 && WordsInOrder(q, Words(passage));
        }

        /// <summary>Whether the quote words are exactly the words of one table cell.</summary>
        private static bool IsWholeTableCell(string[] quoteWords, string passage)
        {
            if (string.IsNullOrEmpty(passage) || passage.IndexOf('|') < 0)
                return false;

            foreach (string line in passage.Split('\n'))
            {
                if (line.IndexOf('|') < 0)
                    continue;
                // Because the whole cell must match, the quote "major public" does not match the
                // cell "major public-health threat".
                foreach (string cell in line.Split('|'))
                    if (Words(cell).SequenceEqual(quoteWords, StringComparer.Ordinal))
                        return true;
            }

            return false;
        }

        /// <summary>
        /// Pipes, punctuation and hyphens all fall away here, so "public-health" becomes two words.
        /// </summary>
        private static string[] Words(string s) =>
            Regex.Matches(FactCheckClaimExtractor.NormalizeForMatch(s), "[a-z0-9]+")
                 .Cast<Match>().Select(m => m.Value).ToArray();

        /// <summary>True if q's words appear in p in order, each within MaxWordGap words of the previous.</summary>
        private static bool WordsInOrder(string[] q, string[] p)
        {
            // Every occurrence of the first word is tried as a start, because a greedy match from
            // an earlier occurrence can fail where a later one succeeds.
            for (int start = 0; start < p.Length; start++)
            {
                if (p[start] != q[0])
                    continue;
                int last = start;
                int i = 1;
                for (; i < q.Length; i++)
                {
                    int found = -1;
                    // At most 25 words may be skipped between matches; for example, after a match
                    // at index 10, the next word must be found between index 11 and 36.
                    for (int j = last + 1; j < p.Length && j <= last + 1 + MaxWordGap; j++)
                        if (p[j] == q[i]) { found = j; break; }
                    if (found < 0)
                        break;
                    last = found;
                }
                if (i == q.Length)
                    return true;
            }
            return false;
        }

        /// <summary>Quotes of fewer than three words must contain a number, so they cannot "verify" just by being a substring of something common.</summary>
        private static bool LongEnough(string normalizedQuote)
        {
            int wordCount = Regex.Matches(normalizedQuote, "[a-z0-9]+").Count;
            // A one- or two-word quote passes only if it contains a digit, for example "17.2 mg".
            return wordCount >= 3 || (wordCount >= 1 && Regex.IsMatch(normalizedQuote, "[0-9]"));
        }

        private static bool QuoteFoundContiguous(string quote, string passage)
        {
            // Surrounding quotes are trimmed, so a quote the model wrapped in quotation marks
            // still matches.
            string q = FactCheckClaimExtractor.NormalizeForMatch(quote).Trim('"', '\'', ' ');
            string p = FactCheckClaimExtractor.NormalizeForMatch(passage);
            if (q.Length == 0 || p.Length == 0)
                return false;
            if (!LongEnough(q))
                return false;

            // An ellipsis ("..." or "…") marks text the quote leaves out, so the quote is split
            // there and each part must appear in the passage in order, forgiving only its
            // trailing punctuation. Internal punctuation is not forgiven.
            string[] parts = Regex.Split(q, @"\s*(?:\.\.\.|\u2026)\s*")
                .Select(s => s.Trim().TrimEnd('.', ',', ';', ':'))
                .Where(s => s.Length > 0)
                .ToArray();

            int cursor = 0;
            foreach (string part in parts)
            {
                // Each part is searched for after the end of the previous part, so the parts must
                // appear in order and cannot overlap.
                int idx = p.IndexOf(part, cursor, StringComparison.Ordinal);
                if (idx < 0)
                    return false;
                cursor = idx + part.Length;
            }

            // A quote made only of ellipses leaves no parts, and is rejected.
            return parts.Length > 0;
        }
    }
}
