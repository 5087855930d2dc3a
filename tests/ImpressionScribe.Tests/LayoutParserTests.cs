/*
 * Parses a layout whose only child is a plain Group holding two described text fields. Both fields
 * must appear as the plan's top-level children in document order, with no level added for the
 * group.
 */
using System.Linq;
using Xunit;

namespace ImpressionScribe.Tests
{
    public class LayoutParserTests
    {
        [Fact]
        public void PlainGroup_KeepsEveryDescribedField()
        {
            var plan = LayoutParser.ParseLayout(
                "<Layout><Group>" +
                "<TextField propertyName=\"title\"><description>Title</description></TextField>" +
                "<TextField propertyName=\"body\"><description>Body</description></TextField>" +
                "</Group></Layout>");

            Assert.Equal(new[] { "title", "body" }, plan.Children.Select(c => c.PropertyName));
        }
    }
}
