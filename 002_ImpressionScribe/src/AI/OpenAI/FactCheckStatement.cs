/*
 * Holds one statement for fact-checking, with its storyboard index and title, source field name
 * and description, a key, and a list of location strings.
 */
using System.Collections.Generic;

namespace ImpressionScribe.AI.OpenAI
{
    public sealed class FactCheckStatement
    {
        public string? Id { get; set; }
        public string? Text { get; set; }
        public int StoryboardIndex { get; set; }
        public string? StoryboardTitle { get; set; }
        public string? FieldName { get; set; }
        public string? FieldDescription { get; set; }
        public string? Key { get; set; }
        public List<string> Locations { get; } = new List<string>();
    }
}
