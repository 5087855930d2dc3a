/*
 * Holds JSON, optional stage PNG bytes, file name and notice for a canvas background.
 */
namespace ImpressionScribe.AI.OpenAI
{
    internal sealed class CanvasBackgroundResult
    {
        public string Json { get; set; }

        public byte[]? StagePng { get; set; }

        public string FileName { get; set; }

        public string Notice { get; set; }
    }
}
