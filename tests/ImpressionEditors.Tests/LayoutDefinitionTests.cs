/*
 * Checks that LayoutDefinitions finds and updates layouts by storyboard type ignoring case, and
 * that LayoutDefinition reads the category attribute of its layout XML into StoryboardCategories.
 */
using Impression.Editors.DataEditors;
using Impression.Persistence;
using Xunit;

namespace ImpressionEditors.Tests
{
    public class LayoutDefinitionTests
    {
        [Fact]
        public void EachStoryboardTypeHasOneLayoutFoundIgnoringCase()
        {
            var layouts = new LayoutDefinitions();
            layouts.Add(new LayoutDefinition("Quiz", "<Layout category=\"Question\"><TextField propertyName=\"Stem\" /></Layout>", "quiz.template"));
            layouts.Add(new LayoutDefinition("menu", "<Layout category=\"menu\" />"));
            layouts.Add(new LayoutDefinition("quiz", "<Layout category=\"questions\" />"));

            // Adding "quiz" after "Quiz" leaves two entries, not three. The lookup for "QUIZ"
            // yields the questions category written in the later quiz entry.
            Assert.Equal(2, layouts._layouts.Count);
            Assert.Equal(StoryboardCategories.questions, layouts.GetLayoutDefinitionOf("QUIZ").Category);
            Assert.Equal(StoryboardCategories.menu, layouts.GetLayoutDefinitionOf("Menu").Category);
            Assert.Null(layouts.GetLayoutDefinitionOf("video"));
        }

        [Fact]
        public void SetLayoutOfUpdatesTheStoredDefinition()
        {
            var layouts = new LayoutDefinitions();
            var stored = new LayoutDefinition("menu", "<Layout category=\"menu\" />");
            layouts.Add(stored);

            // "MENU" matches the stored "menu", and that same object gets the new Category and
            // Filename. The unknown type "title" is added instead.
            layouts.SetLayoutOf(new LayoutDefinition("MENU", "<Layout category=\"layout\" />", "menu.template"));
            layouts.SetLayoutOf(new LayoutDefinition("title", "<Layout category=\"presentation\" />"));

            Assert.Equal(StoryboardCategories.layout, stored.Category);
            Assert.Equal("menu.template", stored.Filename);
            Assert.Equal(StoryboardCategories.presentation, layouts.GetLayoutDefinitionOf("title").Category);
        }

        [Theory]
        [InlineData("<Layout category=\"nonsense\" />")]
        [InlineData(null)]
        public void LayoutWithoutAKnownCategoryIsUndefined(string layout)
        {
            // An unrecognised category value and a null layout string both give Undefined rather
            // than throwing.
            Assert.Equal(StoryboardCategories.Undefined, new LayoutDefinition("x", layout, null).Category);
        }
    }
}
