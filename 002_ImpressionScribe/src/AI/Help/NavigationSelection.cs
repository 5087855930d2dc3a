/*
 * Resolves a name the user typed to lesson or storyboard candidates and turns an unresolved result
 * into a failure message. Match returns the first tier that has any hits: exact ID compared
 * case-insensitively on the raw text, then equal normalized identifier, then equal normalized
 * title, and finally a substring match on the normalized title or identifier. Explain turns the
 * list of matches into the text reported back.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ImpressionScribe.AI.Help
{
    internal sealed class NavigationCandidate
    {
        internal string Id, Title, Identifier;
    }

    internal static class NavigationSelection
    {
        internal static List<NavigationCandidate> Match(IEnumerable<NavigationCandidate> candidates, string requested)
        {
            var name = ScribeActionRequest.Normalize(requested);
            // A request made only of punctuation normalizes to empty and matches nothing; without
            // this check, Contains("") in the last tier would match every candidate.
            if (string.IsNullOrEmpty(name)) return new List<NavigationCandidate>();
            // The candidates are materialized once because up to four passes enumerate them.
            var supplied = candidates.ToList();
            var matches = supplied.Where(c => string.Equals(c.Id, requested, StringComparison.OrdinalIgnoreCase)).ToList();
            if (matches.Count > 0) return matches;
            matches = supplied.Where(c => !string.IsNullOrWhiteSpace(c.Identifier) && ScribeActionRequest.Normalize(c.Identifier) == name).ToList();
            if (matches.Count > 0) return matches;
            matches = supplied.Where(c => ScribeActionRequest.Normalize(c.Title) == name).ToList();
            return matches.Count > 0 ? matches
                : supplied.Where(c => ScribeActionRequest.Normalize(c.Title).Contains(name) || (!string.IsNullOrWhiteSpace(c.Identifier) && ScribeActionRequest.Normalize(c.Identifier).Contains(name))).ToList();
        }

        internal static ScribeActionResult Explain(List<NavigationCandidate> matches, string entity, string requested)
        {
            if (matches.Count == 0) return ScribeActionResult.Failure("No " + entity + " matches '" + requested + "'.");
            // Explain always returns a failure; when there are more than eight matches, only the
            // first eight are listed, with a note saying so.
            return ScribeActionResult.Failure("Several " + entity + "s match '" + requested + "':\n" + string.Join("\n", matches.Take(8).Select(c => "• " + c.Title + (string.IsNullOrWhiteSpace(c.Identifier) ? "" : " (" + c.Identifier + ")") + " [ID: " + c.Id + "]")) + (matches.Count > 8 ? "\nOnly the first eight matches are shown." : "") + "\nAsk again with the full title, identifier or ID.");
        }
    }
}
