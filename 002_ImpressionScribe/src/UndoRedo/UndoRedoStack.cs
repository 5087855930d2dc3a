using System.Linq;
using System.Collections.Generic;

namespace ImpressionScribe.UndoRedo
{
    /// <summary>A recorded edit: Do applies it again (redo), Undo reverts it; each says whether it worked.</summary>
    public interface ICommand<T>
    {
        bool Do();
        bool Undo();
    }

    /// <summary>
    /// The undo and redo history. A new edit clears the redo side. A step moves to the other stack
    /// only when its command succeeds, so a failed undo or redo stays where it was to be tried again.
    /// </summary>
    public class UndoRedoStack<T>
    {
        public Stack<ICommand<T>> UndoStack { get; } = new Stack<ICommand<T>>();
        public Stack<ICommand<T>> RedoStack { get; } = new Stack<ICommand<T>>();

        public int UndoCount => UndoStack.Count;
        public int RedoCount => RedoStack.Count;

        public void Push(ICommand<T> command)
        {
            UndoStack.Push(command);
            RedoStack.Clear();
        }

        public bool Undo()
        {
            if (UndoStack.Count == 0 || !UndoStack.Peek().Undo())
                return false;
            RedoStack.Push(UndoStack.Pop());
            return true;
        }

        public bool Redo()
        {
            if (RedoStack.Count == 0 || !RedoStack.Peek().Do())
                return false;
            UndoStack.Push(RedoStack.Pop());
            return true;
        }

        public void Reset()
        {
            UndoStack.Clear();
            RedoStack.Clear();
        }
    }

    /// <summary>What the next undo or redo would do: where (storyboard), what action, and the value it brings back.</summary>
    public class UndoRedoDescription
    {
        public UndoRedoDescription(string location, string action, string changedData)
        {
            Location = location;
            Action = action;
            ChangedData = changedData;
        }

        public string Location { get; set; }
        public string Action { get; set; }
        public string ChangedData { get; set; }

        /// <summary>"Location: Action ChangedData", leaving out the blank parts (the undo/redo tool tip).</summary>
        public override string ToString()
        {
            string text = string.Join(" ", new[] { Action, ChangedData }.Where(s => !string.IsNullOrWhiteSpace(s)));
            return string.IsNullOrWhiteSpace(Location) ? text : Location + ": " + text;
        }
    }
}
