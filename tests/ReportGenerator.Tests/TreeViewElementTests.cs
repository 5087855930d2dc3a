/*
 * Checks that once a node is removed from its parent's children, its NextItem is null even though
 * a sibling came after it.
 */
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    public class TreeViewElementTests
    {
        [Fact]
        public void NextItemOfARemovedNodeIsNull()
        {
            TreeViewElement parent = new TreeViewElement(null, null);
            TreeViewElement first = new TreeViewElement(null, parent);
            parent.Children.Add(first);
            parent.Children.Add(new TreeViewElement(null, parent));

            Assert.True(first.Remove());
            Assert.Null(first.NextItem);
        }
    }
}
