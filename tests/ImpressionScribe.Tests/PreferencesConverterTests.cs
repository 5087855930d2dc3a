/*
 * Round-trips preference settings through PreferencesConverter's string form. It checks that a
 * dictionary path containing a comma comes back intact, along with the three flags and the
 * autosave choice.
 */
using Xunit;

namespace ImpressionScribe.Tests
{
    public sealed class PreferencesConverterTests
    {
        [Fact]
        public void DictionaryPathWithCommaSurvivesSaveAndReload()
        {
            var converter = new PreferencesConverter();
            // The path holds a comma and a space, and both must survive in the saved string for
            // the equality below to pass.
            var saved = new PreferenceSettings { CustomDictionaryPath = "/home/a/Smith, John/custom.dic", PromptWhenDelete = true, WarnUnusedStoryboards = false, EncodeInLessonDumps = true, AutosaveFrequency = AutoSaveOptions.storyboardChanged };

            // Null context and culture are passed to both directions of the conversion.
            var loaded = (PreferenceSettings)converter.ConvertFrom(null, null, converter.ConvertTo(null, null, saved, typeof(string)));

            Assert.Equal(saved.CustomDictionaryPath, loaded.CustomDictionaryPath);
            Assert.True(loaded.PromptWhenDelete);
            Assert.False(loaded.WarnUnusedStoryboards);
            Assert.True(loaded.EncodeInLessonDumps);
            Assert.Equal(AutoSaveOptions.storyboardChanged, loaded.AutosaveFrequency);
        }
    }
}
