/*
 * Checks that adding a property after removing the first of three gives a token no remaining
 * property holds, so every token in the collection stays distinct.
 */
using System.Linq;
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    public class ParagraphElementTests
    {
        [Fact]
        public void PropertyAddedAfterARemovalGetsAFreeToken()
        {
            ParagraphElement paragraph = new ParagraphElement();
            paragraph.AddProperty();
            paragraph.AddProperty();
            paragraph.AddProperty();
            paragraph.RemoveProperty(paragraph.ParagraphDataCollection[0]);

            paragraph.AddProperty();

            string[] tokens = paragraph.ParagraphDataCollection.Select(x => x.Token).ToArray();
            // Equal counts before and after Distinct mean no token repeats.
            Assert.Equal(tokens.Length, tokens.Distinct().Count());
        }
    }
}
