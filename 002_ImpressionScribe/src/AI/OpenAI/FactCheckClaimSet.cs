/*
 * Groups the statements gathered for fact-checking with per-storyboard context and a count of
 * skipped storyboards.
 */
using System.Collections.Generic;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed class FactCheckClaimSet
    {
        public int SkippedStoryboards { get; set; }
        public List<FactCheckStatement> Statements { get; } = new List<FactCheckStatement>();
        public List<FactCheckStoryboardContext> Storyboards { get; } = new List<FactCheckStoryboardContext>();
    }
}
