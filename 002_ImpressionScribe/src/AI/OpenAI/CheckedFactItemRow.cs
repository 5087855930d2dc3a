using System;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// One atomic item in a CheckedFact (factual checking) document.
    /// </summary>
    public sealed class CheckedFactItemRow
    {
        /// <summary>
        /// Not checked for range or uniqueness here; duplicate or negative values are stored as
        /// given.
        /// </summary>
        public int Index { get; set; }
        public string Claim { get; set; }
        /// <summary>
        /// Defaults to false until set.
        /// </summary>
        public bool Check { get; set; }
        public string Classification { get; set; }
        public string Notes { get; set; }
        public string Evidence { get; set; }
        public string SourcePath { get; set; }
    }
}
