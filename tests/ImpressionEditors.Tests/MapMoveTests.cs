/*
 * Tests MapTree's moves, checked-item export and deletion on a small course map. Each test builds
 * the tree afresh with Course, applies one operation and writes the result into a CourseMap. Shape
 * flattens that map into ids in order, with "parent>child" for nested items, so a whole structure
 * is compared in one assertion.
 */
using System.Linq;
using Impression.Editors.MapEditors;
using Impression.Persistence;
using Xunit;

namespace ImpressionEditors.Tests
{
    public class MapMoveTests
    {
        /// <summary>
        /// A: [A1, A2], B, C: [C1]
        /// </summary>
        private static MapTree Course()
        {
            var map = new CourseMap("Course");
            map.Append(new[] { "A", "B", "C" });
            map.AppendChild("A", new[] { "A1", "A2" });
            map.AppendChild("C", "C1");
            return MapTree.FromMap(map);
        }

        /// <summary>
        /// An empty-string parent marks a top-level item, which is written as the bare id.
        /// </summary>
        private static string Shape(ItemMap map) =>
            string.Join(",", map.ToArray().Select(id => map.ParentOf(id) == "" ? id : map.ParentOf(id) + ">" + id));

        private static string MoveAndWrite(string id, MoveTypes type, bool expected = true)
        {
            var tree = Course();
            // CanMove and Move must agree on the same tree, and a refused move must leave the
            // written shape as loaded.
            Assert.Equal(expected, tree.CanMove(tree.Find(id), type));
            Assert.Equal(expected, tree.Move(tree.Find(id), type));
            return Shape(tree.ToMap(new CourseMap()));
        }

        [Fact]
        public void LoadedMapIsGivenBackUnchanged()
        {
            var tree = Course();
            var map = tree.ToMap(new CourseMap());
            Assert.Equal("Course", map.Name);
            Assert.Equal("A,A>A1,A>A2,B,C,C>C1", Shape(map));
        }

        [Fact]
        public void UpAndDownSwapSiblings()
        {
            // B is second at the top level, so Up swaps it with A. A1 Down swaps it with A2 inside
            // A.
            Assert.Equal("B,A,A>A1,A>A2,C,C>C1", MoveAndWrite("B", MoveTypes.Up));
            Assert.Equal("A,A>A2,A>A1,B,C,C>C1", MoveAndWrite("A1", MoveTypes.Down));
        }

        [Fact]
        public void UpAndDownCrossIntoTheNeighbourOfTheParent()
        {
            // C1 is first under C: it goes up to the end of B's children.
            Assert.Equal("A,A>A1,A>A2,B,B>C1,C", MoveAndWrite("C1", MoveTypes.Up));
            // A2 is last under A: it goes down to the start of B's children.
            Assert.Equal("A,A>A1,B,B>A2,C,C>C1", MoveAndWrite("A2", MoveTypes.Down));
        }

        [Fact]
        public void IndentAndOutdent()
        {
            // Indent makes B the last child of the sibling above it, A. Outdent lifts A1 to just
            // after A, leaving A2 under A.
            Assert.Equal("A,A>A1,A>A2,A>B,C,C>C1", MoveAndWrite("B", MoveTypes.Indent));
            Assert.Equal("A,A>A2,A1,B,C,C>C1", MoveAndWrite("A1", MoveTypes.Outdent));
        }

        [Fact]
        public void MovesWithNowhereToGoAreRefused()
        {
            // Each case is refused: A is first at the top level, C is last, A1 has no earlier
            // sibling to go under, and B is already top-level.
            Assert.Equal("A,A>A1,A>A2,B,C,C>C1", MoveAndWrite("A", MoveTypes.Up, false));
            Assert.Equal("A,A>A1,A>A2,B,C,C>C1", MoveAndWrite("C", MoveTypes.Down, false));
            Assert.Equal("A,A>A1,A>A2,B,C,C>C1", MoveAndWrite("A1", MoveTypes.Indent, false));
            Assert.Equal("A,A>A1,A>A2,B,C,C>C1", MoveAndWrite("B", MoveTypes.Outdent, false));
            Assert.False(Course().CanMove(Course().Root, MoveTypes.Down));
        }

        [Fact]
        public void CheckedMapKeepsCheckedItemsUnderTheirNearestCheckedAncestor()
        {
            var tree = Course();
            // Check with both flags true also ticks A's children. After A1 is unticked and C1
            // ticked, the ticked items are A, A2 and C1.
            tree.Check(tree.Find("A"), true, true);
            tree.Find("A1").Checked = false;
            tree.Find("C1").Checked = true;

            Assert.Equal(3, tree.CheckedCount);
            // With false, the unticked C is dropped and C1 moves to the top level. With true, C is
            // kept as C1's parent.
            Assert.Equal("A,A>A2,C1", Shape(tree.ToCheckedMap(new CourseMap(), false)));
            Assert.Equal("A,A>A2,C,C>C1", Shape(tree.ToCheckedMap(new CourseMap(), true)));
        }

        [Fact]
        public void DeleteWithoutChildrenMovesThemUp()
        {
            var tree = Course();
            // Deleting A with false lifts A1 and A2 into A's place. Deleting C with true takes C1
            // with it.
            tree.Delete(tree.Find("A"), false);
            Assert.Equal("A1,A2,B,C,C>C1", Shape(tree.ToMap(new CourseMap())));
            tree.Delete(tree.Find("C"), true);
            Assert.Equal("A1,A2,B", Shape(tree.ToMap(new CourseMap())));
        }
    }
}
