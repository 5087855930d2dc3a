/*
 * Checks that an example storyboard built from a layout summary writes a colour property with the
 * type "color" in its JSON, under properties and then props.
 */
using ImpressionScribe.AI;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ImpressionScribe.Tests
{
    public class ExampleStoryboardFactoryTests
    {
        [Fact]
        public void AColourPropertyIsWrittenWithTheColourType()
        {
            var layout = new LayoutSummary { sbType = "content", category = "layout" };
            layout.properties["Background"] = new LayoutPropertySummary { propertyType = "colorProp" };
            // No sample children are requested, so the output holds only what the layout's
            // properties produce.
            var json = JObject.Parse(ExampleStoryboardFactory.CreateExampleStoryboardJson(layout, null, "sb1", includeSampleChildren: false));
            Assert.Equal("color", (string)json["properties"]["props"]["Background"]["type"]);
        }
    }
}
