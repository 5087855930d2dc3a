/*
 * Tests TextFinder searches over a lesson built in memory: which parts of a storyboard are
 * searched, how case and match type change what counts as a match, and how identifier and
 * classification are searched only once project properties turn them on. MakeLesson builds the
 * shared fixture with one mapped storyboard, which holds the word in three places, and one
 * unmapped storyboard, which holds it in its title.
 */
using Impression.Components;
using Impression.Persistence;
using Xunit;

namespace Impression.Components.Tests
{
    public class TextFinderTests
    {
        /// <summary>
        /// All five search locations combined, so the tests vary only match type, case and project
        /// settings.
        /// </summary>
        const TextFinderLocations Everywhere = TextFinderLocations.TextProperties | TextFinderLocations.Assets |
                                               TextFinderLocations.TitleIdentifier | TextFinderLocations.ChildElementNames |
                                               TextFinderLocations.Classification;

        // One mapped storyboard with the word in a text property, an asset and a child's name; an
        // unmapped storyboard with it in its title.
        static Lesson MakeLesson()
        {
            Lesson lesson = new Lesson("Find", true);
            Storyboard sb = new Storyboard { Title = "Welcome Screen", Identifier = "WS-01", SBType = "title", Classification = "Intro" };
            sb.Properties.SetString("TitleText", "Hello World", EncodingTypes.None);
            sb.Properties.SetAsset("Graphic", new AssetData("world.png", "A globe"), EncodingTypes.None);
            sb.Children.Add(new ChildElement("WorldButton", "button"));
            lesson.Storyboards.Add(sb);
            lesson.Maps.DefaultMap.Append(sb);
            // Added to Storyboards but never appended to the default map.
            lesson.Storyboards.Add(new Storyboard { Title = "World orphan" });
            return lesson;
        }

        [Fact]
        public void ContainsIgnoringCaseFindsPropertyAssetAndChildNameOfMappedStoryboardsOnly()
        {
            // Contains, ignoring case: "Hello World", the asset "world.png" and the child
            // "WorldButton" make three matches in one storyboard; the unmapped storyboard's title
            // "World orphan" is not counted.
            FindResults results = new TextFinder(false, false).FindTextMatches("world", MakeLesson(), Everywhere, TextFinderMatchTypes.Contains, false, true);

            Assert.Single(results.StoryboardMatches);
            Assert.Equal(3, results.Count);
            // TitleText is listed as the first property match.
            Assert.Equal("TitleText", results.StoryboardMatches[0].PropertyMatches.PropertyMatches[0].PropertyName);
        }

        [Fact]
        public void MatchCaseKeepsOnlyExactCase()
        {
            // With case matched only the asset's lowercase "world.png" is left, since "Hello
            // World" and "WorldButton" have a capital W.
            FindResults results = new TextFinder(false, false).FindTextMatches("world", MakeLesson(), Everywhere, TextFinderMatchTypes.Contains, true, true);

            Assert.Equal(1, results.Count);
            Assert.Equal("Graphic", results.StoryboardMatches[0].PropertyMatches.PropertyMatches[0].PropertyName);
        }

        [Fact]
        public void BeginsAndEndsWithCompareTheEndsOfTheTitle()
        {
            TextFinder finder = new TextFinder(false, false);
            Lesson lesson = MakeLesson();

            // "Welcome Screen" begins with "welcome" when case is ignored.
            Assert.Equal(1, finder.FindTextMatches("welcome", lesson, TextFinderLocations.TitleIdentifier, TextFinderMatchTypes.BeginsWith, false, true).Count);
            // It also ends with "SCREEN" when case is ignored.
            Assert.Equal(1, finder.FindTextMatches("SCREEN", lesson, TextFinderLocations.TitleIdentifier, TextFinderMatchTypes.EndsWith, false, true).Count);
            // "screen" stands only at the end of the title, so BeginsWith finds nothing.
            Assert.Equal(0, finder.FindTextMatches("screen", lesson, TextFinderLocations.TitleIdentifier, TextFinderMatchTypes.BeginsWith, false, true).Count);
        }

        [Fact]
        public void IdentifierAndClassificationAreSearchedOnlyWhenTheProjectSupportsThem()
        {
            Lesson lesson = MakeLesson();
            PersistedPropertiesCollection project = new PersistedPropertiesCollection("properties");
            // Empty project properties turn neither search on, so "WS-01", found only in the
            // identifier, is missed even with Everywhere.
            Assert.Equal(0, new TextFinder(project).FindTextMatches("WS-01", lesson, Everywhere, TextFinderMatchTypes.Contains, false, true).Count);

            // The finder reads General/SupportsIdentifier and
            // Classification/SupportsClassification from the project properties.
            PersistedPropertiesCollection general = new PersistedPropertiesCollection("General");
            general.SetBoolean("SupportsIdentifier", true, EncodingTypes.None);
            project.SetPPC("General", general, EncodingTypes.None);
            PersistedPropertiesCollection classification = new PersistedPropertiesCollection("Classification");
            classification.SetBoolean("SupportsClassification", true, EncodingTypes.None);
            project.SetPPC("Classification", classification, EncodingTypes.None);
            TextFinder finder = new TextFinder(project);

            Assert.Equal(1, finder.FindTextMatches("WS-01", lesson, Everywhere, TextFinderMatchTypes.Contains, false, true).Count);
            // "intro" matches the classification "Intro" ignoring case, now that classification is
            // searched.
            Assert.Equal(1, finder.FindTextMatches("intro", lesson, Everywhere, TextFinderMatchTypes.Contains, false, true).Count);
        }
    }
}
