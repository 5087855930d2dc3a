/*
 * Runs Detokenizer against a storyboard with two string properties, one blank, and two assets,
 * checking token replacement, the RTF text and asset tables, the missing-media list, and that
 * escaped entities come out plain. One test sets the static
 * ConnectionInformation.ProjectProperties and puts it back to null in finally.
 */
using System.IO;
using Impression.Persistence;
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    public class DetokenizerTests
    {
        private static Storyboard MakeStoryboard()
        {
            Storyboard storyboard = new Storyboard { SBID = "sb1", Title = "Intro", SBType = "Video" };
            // The braces check that RTF control characters come out backslash-escaped in the text
            // table.
            storyboard.Properties.SetString("Narration", "Welcome {aboard}");
            storyboard.Properties.SetString("Empty", "   ");
            // The upper-case extension still passes the png filter in the assets test, so that
            // filter matches regardless of case.
            storyboard.Properties.SetAsset("Photo", new AssetData("media/photo.PNG", "A photo", "Stock", null));
            storyboard.Properties.SetAsset("Clip", new AssetData("media/clip.mp4", "A clip", "Studio", null));
            return storyboard;
        }

        [Fact]
        public void TokensAndTextTableAreFilledFromTheStoryboard()
        {
            PersistedPropertiesCollection tokens = new PersistedPropertiesCollection("properties");
            tokens.SetString("%COURSE%", "Safety 101");

            // %COURSE% is filled from the token collection, while %TEXT_TABLE% is built from the
            // storyboard's string properties.
            string result = new Detokenizer(tokens, MakeStoryboard()).DetokenizeString("%COURSE%: %TEXT_TABLE%");

            Assert.StartsWith("Safety 101: ", result);
            Assert.Contains(@"\pard\intbl Narration\cell Welcome \{aboard\}\cell\row", result);
            // Blank string properties give no row.
            Assert.DoesNotContain("Empty", result);
            Assert.DoesNotContain("%TEXT_TABLE%", result);
        }

        [Fact]
        public void AssetsTableKeepsOnlyTheExtensionsItNames()
        {
            Detokenizer detokenizer = new Detokenizer(new PersistedPropertiesCollection("properties"), MakeStoryboard());

            string all = detokenizer.DetokenizeString("%ASSETS_TABLE%");
            // The text after ASSETS_TABLE_ names the one extension to keep.
            string pngOnly = detokenizer.DetokenizeString("%ASSETS_TABLE_png%");

            Assert.Contains(@"Photo\cell media/photo.PNG\cell A photo\cell Stock\cell\row", all);
            Assert.Contains(@"Clip\cell media/clip.mp4\cell A clip\cell Studio\cell\row", all);
            Assert.Contains("media/photo.PNG", pngOnly);
            Assert.DoesNotContain("clip.mp4", pngOnly);
        }

        [Fact]
        public void MissingMediaListsOnlyTheFilesNotInTheMediaFolder()
        {
            string mediaFolder = Path.Combine(Path.GetTempPath(), "rg-media-" + Path.GetRandomFileName());
            Directory.CreateDirectory(Path.Combine(mediaFolder, "media"));
            // Only the photo exists under the media folder, so the clip is the single missing
            // file; asset paths are looked up against the MediaPath of the Media properties.
            File.WriteAllText(Path.Combine(mediaFolder, "media", "photo.PNG"), "x");
            try
            {
                PersistedPropertiesCollection project = new PersistedPropertiesCollection("properties");
                PersistedPropertiesCollection media = new PersistedPropertiesCollection("properties");
                media.SetString("MediaPath", mediaFolder);
                project.SetPPC("Media", media);
                ConnectionInformation.ProjectProperties = project;

                string result = new Detokenizer(new PersistedPropertiesCollection("properties"), MakeStoryboard()).DetokenizeString("%MISSING_MEDIA%");

                Assert.Equal("media/clip.mp4", result);
            }
            finally
            {
                ConnectionInformation.ProjectProperties = null;
                Directory.Delete(mediaFolder, true);
            }
        }

        [Fact]
        public void EscapedTextInTheTextTableStaysPlainText()
        {
            TextTableData data = new TextTableData { new TextTableRow { PropertyName = "Note", Text = "x &lt; y and y &gt; z" } };

            // GenerateTextTable is called directly with hand-built rows, so the storyboard's own
            // properties play no part here.
            string table = new Detokenizer(new PersistedPropertiesCollection("properties"), MakeStoryboard()).GenerateTextTable(data, PageOrientation.Portrait);

            // The entities are decoded to the plain characters and, as this row shows, gain no
            // further escaping.
            Assert.Contains(@"\pard\intbl Note\cell x < y and y > z\cell\row", table);
        }
    }
}
