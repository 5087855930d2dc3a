/*
 * Builds small lesson map trees of TreeViewStoryboard nodes and runs batch moves and deletes on
 * several selected nodes at once. The resulting tree is compared as a compact text shape. Node
 * both passes the parent to the constructor and adds the node to the parent's Children, which is
 * the list Shape walks.
 */
using System.Linq;
using Impression.Editors.MapEditors;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>
    /// Moves and deletes of several storyboards selected in the lesson map tree.
    /// </summary>
    public class LessonMapBatchOperationsTests
    {
        private static TreeViewStoryboard Node(string id, TreeViewStoryboard parent)
        {
            var node = new TreeViewStoryboard(id, id, "Text", "Other", parent);
            parent?.Children.Add(node);
            return node;
        }

        /// <summary>
        /// Shape writes a node's title followed by its children in parentheses; for example, a root
        /// with children a and d, where a holds b and c, gives map(a(b,c),d).
        /// </summary>
        private static string Shape(TreeViewStoryboard node) =>
            node.Title + (node.Children.Count == 0 ? "" : "(" + string.Join(",", node.Children.Select(Shape)) + ")");

        [Fact]
        public void Indent_TwoSiblings_BecomeChildrenOfTheirPreviousSiblingInOrder()
        {
            var map = Node("map", null);
            var a = Node("a", map); var b = Node("b", map); var c = Node("c", map); Node("d", map);

            // The selection is given as c before b, yet the indented nodes end up as b then c
            // under a, keeping their tree order.
            Assert.True(LessonMapBatchOperations.Move(new[] { c, b }, MoveTypes.Indent));

            Assert.Equal("map(a(b,c),d)", Shape(map));
            Assert.Same(a, c.Parent);
            Assert.True(a.IsExpanded);
        }

        [Fact]
        public void Up_NodeWithItsSelectedChild_MovesTheSubtreeOnce()
        {
            var map = Node("map", null);
            Node("a", map); var b = Node("b", map); var b1 = Node("b1", b);

            // b is listed twice and its child b1 is selected as well; the subtree moves up one
            // place only once, and b1 stays inside b.
            Assert.True(LessonMapBatchOperations.Move(new[] { b1, b, b }, MoveTypes.Up));

            Assert.Equal("map(b(b1),a)", Shape(map));
        }

        [Fact]
        public void Up_OneBlockedGroup_BlocksTheWholeMove()
        {
            var map = Node("map", null);
            var a = Node("a", map); Node("a1", a); var a2 = Node("a2", a);
            var b = Node("b", map); var b1 = Node("b1", b); Node("b2", b);

            // a2 alone could move up, but b1 is already first in b, so the whole batch is refused
            // and nothing moves.
            Assert.False(LessonMapBatchOperations.Move(new[] { a2, b1 }, MoveTypes.Up));
            // a sits directly under the map root, so it has no level to outdent to.
            Assert.False(LessonMapBatchOperations.CanMove(new[] { a }, MoveTypes.Outdent));
            Assert.Equal("map(a(a1,a2),b(b1,b2))", Shape(map));
        }

        [Fact]
        public void Delete_KeepingChildren_PutsThemInTheRemovedNodesPlace()
        {
            var map = Node("map", null);
            Node("a", map); var b = Node("b", map); var b1 = Node("b1", b); Node("b2", b); Node("c", map);

            // Deleting b without its children puts b1 and b2 in b's position, between a and c.
            LessonMapBatchOperations.Delete(new[] { b }, includeChildren: false);

            Assert.Equal("map(a,b1,b2,c)", Shape(map));
            Assert.Same(map, b1.Parent);
        }

        [Fact]
        public void Delete_KeepingChildren_WithTheMapRootSelected_DeletesTheOthers()
        {
            var map = Node("map", null);
            Node("a", map); var b = Node("b", map); Node("b1", b);

            // The map root in the selection is left in place, while b is removed and its child b1
            // takes its position.
            LessonMapBatchOperations.Delete(new[] { map, b }, includeChildren: false);

            Assert.Equal("map(a,b1)", Shape(map));
        }
    }
}
