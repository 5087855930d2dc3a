/*
 * Matches node paths against wildcard globs, case-insensitively and with backslashes treated as
 * forward slashes. GlobMatcher compiles one pattern into an anchored regex, and GlobSet keeps one
 * matcher per non-blank pattern and reports whether any of them accepts a path.
 */
using System.Collections.Generic;
using System.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// A node-path glob. <see cref="GlobMatcher"/> translates one pattern into a regex
    /// (escaped, with <c>*</c> and <c>?</c> as wildcards); <see cref="GlobSet"/> ORs several of them.
    /// </summary>
    internal sealed class GlobMatcher
    {
        private readonly System.Text.RegularExpressions.Regex _regex;

        public GlobMatcher(string pattern)
        {
            if (string.IsNullOrWhiteSpace(pattern))
                throw new System.ArgumentException("Pattern cannot be null/empty.", nameof(pattern));

            pattern = NormalizeSlashes(pattern.Trim());
            var translated = "^" + System.Text.RegularExpressions.Regex.Escape(pattern)
                .Replace("\\*", ".*").Replace("\\?", ".") + "$";

            _regex = new System.Text.RegularExpressions.Regex(translated,
                System.Text.RegularExpressions.RegexOptions.IgnoreCase |
                System.Text.RegularExpressions.RegexOptions.CultureInvariant);
        }

        public bool IsMatch(string input)
        {
            input = NormalizeSlashes(input ?? string.Empty);
            return _regex.IsMatch(input);
        }

        private static string NormalizeSlashes(string s) => (s ?? string.Empty).Replace('\\', '/');
    }

    /// <summary>Matches any of zero or more node-path globs.</summary>
    internal sealed class GlobSet
    {
        private readonly List<GlobMatcher> _matchers;

        public GlobSet(IEnumerable<string> patterns)
        {
            // Blank patterns are skipped rather than thrown on, so a null or empty list makes
            // AnyMatch always false.
            _matchers = (patterns ?? Enumerable.Empty<string>())
                .Where(p => !string.IsNullOrWhiteSpace(p))
                .Select(p => new GlobMatcher(p))
                .ToList();
        }

        public bool AnyMatch(string path) => _matchers.Any(m => m.IsMatch(path ?? string.Empty));
    }
}
