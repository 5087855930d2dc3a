using System.Collections.Generic;

namespace ImpressionScribe.AI.OpenAI;

// The structured report returned by the fact checker: how much checking was done, how each factual
// claim was classified, which claims had evidence, and anything that was explicitly left unverified.
public sealed class FactCheckerReport
{
    // Credibility score, or null when there is none.
    public double? score { get; set; }

    // How the score was derived.
    public string? scoreMethod { get; set; }

    /// <summary>
    /// Null when the reply carried no summary; callers must not assume it is present.
    /// </summary>
    public Summary? summary { get; set; }

    /// <summary>
    /// Each entry is one candidate claim, whether or not it was checked.
    /// </summary>
    public List<Item>? items { get; set; }

    /// <summary>
    /// Claims that could not be verified, with why and what would settle them.
    /// </summary>
    public List<MissingInfo>? missingInfo { get; set; }

    // Problems noticed while handling the model's reply.
    public List<string> warnings { get; set; } = new();

    // Counts of what was checked.
    public sealed class Summary
    {
        /// <summary>
        /// Every candidate counted, including those skipped as non-factual or not checked.
        /// </summary>
        public int totalCandidates { get; set; }
        public int checkedClaims { get; set; }
        public int supported { get; set; }
        public int inferred { get; set; }
        public int unsupported { get; set; }
        public int contradicted { get; set; }
        public int unverified { get; set; }
        public int skippedNonFactual { get; set; }
        public int notChecked { get; set; }
        public int withEvidence { get; set; }
    }

    // One claim-like item.
    public sealed class Item
    {
        public string? claim { get; set; }
        /// <summary>
        /// Whether this item was checked at all; false for non-factual or unchecked candidates.
        /// </summary>
        public bool check { get; set; }
        /// <summary>
        /// Meaningful only when check is true.
        /// </summary>
        public string? classification { get; set; }
        public List<string>? evidence { get; set; }
        public string? notes { get; set; }
        public string? sourcePath { get; set; }
    }

    /// <summary>
    /// A claim left unverified, with the reason and a suggested way to settle it.
    /// </summary>
    public sealed class MissingInfo
    {
        public string? claim { get; set; }
        public string? whyMissing { get; set; }
        public string? suggestedFix { get; set; }
    }
}
