/*
 * Carries one storyboard's index, identifier, title, type, category and field text for fact-check
 * context.
 */
namespace ImpressionScribe.AI.OpenAI
{
    public sealed class FactCheckStoryboardContext
    {
        public int Index { get; set; }
        public string? Sbid { get; set; }
        public string? Title { get; set; }
        public string? Type { get; set; }
        public string? Category { get; set; }
        public string? Fields { get; set; }
    }
}
