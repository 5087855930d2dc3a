/*
 * Converts HTML whose sentence is broken across a CRLF in the source to text, then splits it,
 * expecting one statement with a single space where the break was.
 */
using ImpressionScribe.AI.OpenAI;
using Xunit;

namespace ImpressionScribe.Tests
{
    public class FactCheckClaimExtractorTests
    {
        [Fact]
        public void ASentenceWrappedAcrossSourceLinesStaysOneStatement()
        {
            var text = FactCheckClaimExtractor.HtmlToText("<p>A carbon dioxide extinguisher\r\nis safe on electrical fires.</p>");
            Assert.Equal(new[] { "A carbon dioxide extinguisher is safe on electrical fires." }, FactCheckClaimExtractor.SplitStatements(text));
        }
    }
}
