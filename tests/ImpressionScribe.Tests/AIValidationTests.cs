/*
 * Checks Scribe's handling of model output without any server: JsonRepair on strict and relaxed
 * JSON, paragraph deduplication, output-token budgets, required-field checks against a layout, XSD
 * validation of storyboard and lesson XML, and sentence extraction for fact checks. Helpers build
 * the inputs: a storyboard of one category, storyboard JSON in the properties and children shape,
 * and a small schema file in the temp folder that each test deletes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Impression.Persistence;
using ImpressionScribe.AI;
using ImpressionScribe.AI.OpenAI;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>The AI assistants' checks on what a model returns, through Scribe's own assembly.</summary>
    public class AIValidationTests
    {
        [Fact]
        public void JsonRepairTakesStrictJsonAndTurnsHeadingsIntoBoldParagraphs()
        {
            // The out json string is the repaired text, and it carries the rewritten heading as
            // well as the parsed token.
            Assert.True(JsonRepair.TryParseRobust("{\"text\": \"<h2>Safety</h2>\"}", out var token, out var json, out _));
            Assert.Equal("<p><strong>Safety</strong></p>", (string)token["text"]);
            Assert.Contains("<p><strong>Safety</strong></p>", json);
        }

        [Fact]
        public void JsonRepairReadsRelaxedJsonWithoutCommasOrQuotes()
        {
            // Keys and values are unquoted and separated by line breaks instead of commas.
            Assert.True(JsonRepair.TryParseRobust("{\n  title: Fire safety\n  count: 2\n}", out var token, out _, out _));
            Assert.Equal("Fire safety", (string)token["title"]);
            Assert.Equal(2, (int)token["count"]);
        }

        [Fact]
        public void TextDeduplicatorDropsRepeatedAndNearlyRepeatedParagraphs()
        {
            // The third paragraph differs from the first only in its end punctuation, and the
            // fourth repeats the second exactly. Both are dropped, and the first wording of each
            // is kept.
            string text = "Check the extinguisher monthly.\n\nRaise the alarm first.\n\nCheck the extinguisher monthly!\n\nRaise the alarm first.";
            Assert.Equal("Check the extinguisher monthly.\n\nRaise the alarm first.", TextDeduplicator.DeduplicateByParagraph(text));
        }

        [Fact]
        public void TokenBudgetFollowsTheCategoriesAndTheReasoningEffort()
        {
            var storyboards = new[] { StoryboardOf(StoryboardCategories.Overview), StoryboardOf(StoryboardCategories.KeyPoints), StoryboardOf(StoryboardCategories.KeyPoints) };
            // 12000 + 5000 + 5000 + 8000 overhead, x1.1 margin, /4 chars a token, x1.1 for medium effort.
            Assert.Equal(9075, LessonTokenBudgetEstimator.EstimateMaxOutputTokens(storyboards, AiReasoningOptions.Medium));
            // With no storyboards at High effort, the expected budget is 8000.
            Assert.Equal(8000, LessonTokenBudgetEstimator.EstimateMaxOutputTokens(new Storyboard[0], AiReasoningOptions.High));
            Assert.Throws<ArgumentNullException>(() => LessonTokenBudgetEstimator.EstimateMaxOutputTokens(null, null));
        }

        private static Storyboard StoryboardOf(StoryboardCategories category) => new Storyboard { Category = category };

        /// <summary>
        /// Body and Step are required, and each Step needs its own Text. Timed is also marked
        /// required but declares isChecked="false", which the next test treats as a default that
        /// may be left out.
        /// </summary>
        private const string Layout = "<layout><TextBox propertyName=\"Body\"><meta name=\"required\">true</meta></TextBox>"
            + "<CheckBox propertyName=\"Timed\" isChecked=\"false\"><meta name=\"required\">true</meta></CheckBox>"
            + "<SequencerItem propertyName=\"Step\"><meta name=\"required\">true</meta><TextBox propertyName=\"Text\"><meta name=\"required\">true</meta></TextBox></SequencerItem></layout>";

        /// <summary>
        /// Body sits under properties.props, and each step becomes a child named Step with its Text
        /// prop. Timed is never written, and each child gets a new GUID id.
        /// </summary>
        private static JObject StoryboardJson(string body, params string[] steps) => JObject.FromObject(new
        {
            type = "procedure",
            properties = new { name = "properties", props = new { Body = new { type = "string", value = body } } },
            children = new { name = "children", children = steps.Select(s => new { id = Guid.NewGuid().ToString(), name = "Step", props = new { Text = new { type = "string", value = s } } }) }
        });

        [Fact]
        public void RequiredFieldsPassWhenFilledAndADeclaredDefaultMayBeLeftOut()
        {
            Assert.True(RequiredFieldsValidator.TryValidate(StoryboardJson("Pull the pin.", "Aim low."), Layout, out var errors), errors);
        }

        [Fact]
        public void RequiredFieldsNameWhatIsEmptyOrMissing()
        {
            // "<p>&nbsp;</p>" counts as an empty Body, and no steps fails the Step rule. Both
            // problems are reported in the one errors string.
            Assert.False(RequiredFieldsValidator.TryValidate(StoryboardJson("<p>&nbsp;</p>"), Layout, out var errors));
            Assert.Contains("'Body' (it is empty)", errors);
            Assert.Contains("at least one 'Step' item", errors);
        }

        private static string Xsd()
        {
            string path = Path.Combine(Path.GetTempPath(), "scribe-ai-" + Guid.NewGuid().ToString("N") + ".xsd");
            // The schema declares a storyboard root with a required sbid attribute and one title
            // child.
            File.WriteAllText(path, "<xs:schema xmlns:xs=\"http://www.w3.org/2001/XMLSchema\"><xs:element name=\"storyboard\"><xs:complexType>"
                + "<xs:sequence><xs:element name=\"title\" type=\"xs:string\"/></xs:sequence><xs:attribute name=\"sbid\" type=\"xs:string\" use=\"required\"/>"
                + "</xs:complexType></xs:element></xs:schema>");
            return path;
        }

        [Fact]
        public void XmlValidatorsAcceptXmlOfTheSchemaAndListWhatBreaksIt()
        {
            string xsd = Xsd();
            Assert.True(XMLValidators.ValidateStoryboardXml("<storyboard sbid=\"1\"><title>Alarm</title></storyboard>", xsd, out var none), none);
            // ValidateLessonXml runs against the same schema here. The missing sbid and the
            // unexpected name child produce messages that include "Error:".
            Assert.False(XMLValidators.ValidateLessonXml("<storyboard><name>Alarm</name></storyboard>", xsd, out var errors));
            Assert.Contains("sbid", errors);
            Assert.Contains("Error:", errors);
            // An unclosed title makes the XML malformed. This is reported with an "Exception:"
            // prefix rather than as schema errors.
            Assert.False(XMLValidators.ValidateStoryboardXml("<storyboard sbid=\"1\"><title>", xsd, out var broken));
            Assert.StartsWith("Exception:", broken);
            File.Delete(xsd);
        }

        [Fact]
        public void XmlValidatorsRefuseARootTheSchemaDoesNotDeclare()
        {
            string xsd = Xsd();
            const string foreign = "<storyboard xmlns=\"urn:other\" sbid=\"1\"><title>Alarm</title></storyboard>";
            // A root in another namespace is refused by both validators, and the error names it as
            // namespace:local name.
            Assert.False(XMLValidators.ValidateStoryboardXml(foreign, xsd, out var errors));
            Assert.Contains("urn:other:storyboard", errors);
            Assert.False(XMLValidators.ValidateLessonXml(foreign, xsd, out _));
            File.Delete(xsd);
        }

        [Fact]
        public void FactCheckClaimsAreTheStoryboardsSentences()
        {
            var lesson = new Lesson("Fire safety", true);
            var storyboard = new Storyboard { Title = "Using an extinguisher", SBType = "content" };
            storyboard.Properties.SetString("Body", "<p>A carbon dioxide extinguisher is safe on electrical fires. Water must never be used on burning oil.</p>");
            lesson.Storyboards.Add(storyboard);
            // Each sentence of the storyboard's body becomes a statement tagged with the
            // storyboard title. The set in the third argument holds SBIDs to leave out, so
            // excluding the only storyboard gives no statements.
            var claims = FactCheckClaimExtractor.Extract(lesson.ToXmlString(), null, null);
            Assert.Contains(claims.Statements, s => s.Text.Contains("carbon dioxide extinguisher is safe on electrical fires"));
            Assert.Contains(claims.Statements, s => s.Text.StartsWith("Water must never be used on burning oil"));
            Assert.All(claims.Statements, s => Assert.Equal("Using an extinguisher", s.StoryboardTitle));
            Assert.Empty(FactCheckClaimExtractor.Extract(lesson.ToXmlString(), null, new HashSet<string> { storyboard.SBID }).Statements);
        }
    }
}
