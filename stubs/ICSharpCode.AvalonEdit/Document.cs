// Stand-in for AvalonEdit's document model (ICSharpCode.AvalonEdit.Document): the text of an editor,
// changed by offset, with an undo stack of the changes.
using System;
using System.Collections.Generic;

namespace ICSharpCode.AvalonEdit.Document
{
    public interface ISegment
    {
        int Offset { get; }
        int Length { get; }
        int EndOffset { get; }
    }

    public class TextSegment : ISegment
    {
        public int StartOffset { get; set; }
        public int Length { get; set; }
        public int Offset => StartOffset;
        public int EndOffset => StartOffset + Length;
    }

    public class TextDocument
    {
        private string _text = string.Empty;

        public TextDocument() { }

        public TextDocument(string initialText)
        {
            _text = initialText ?? string.Empty;
        }

        /// <summary>Raised after each change of the text.</summary>
        public event EventHandler TextChanged;

        public UndoStack UndoStack { get; } = new UndoStack();

        public string Text
        {
            get => _text;
            set => Replace(0, _text.Length, value ?? string.Empty);
        }

        public int TextLength => _text.Length;

        public char GetCharAt(int offset) => _text[offset];

        public void Insert(int offset, string text) => Replace(offset, 0, text);

        public void Remove(int offset, int length) => Replace(offset, length, string.Empty);

        public void Replace(ISegment segment, string text) => Replace(segment.Offset, segment.Length, text);

        public void Replace(int offset, int length, string text)
        {
            if (offset < 0 || length < 0 || offset + length > _text.Length)
                throw new ArgumentOutOfRangeException(nameof(offset));
            string removed = _text.Substring(offset, length);
            text = text ?? string.Empty;
            if (removed == text) return;
            _text = _text.Substring(0, offset) + text + _text.Substring(offset + length);
            UndoStack.Push(offset, removed, text);
            TextChanged?.Invoke(this, EventArgs.Empty);
        }

        internal void SetTextWithoutUndo(string text)
        {
            if (_text == text) return;
            UndoStack.Push(0, _text, text);
            _text = text;
            TextChanged?.Invoke(this, EventArgs.Empty);
        }
    }

    /// <summary>The changes made to a document, newest last.</summary>
    public sealed class UndoStack
    {
        private readonly List<(int Offset, string Removed, string Inserted)> _changes = new List<(int, string, string)>();

        internal void Push(int offset, string removed, string inserted) => _changes.Add((offset, removed, inserted));

        /// <summary>
        /// Changes are only recorded here. This stub has no Undo, Redo or CanUndo, unlike
        /// AvalonEdit's UndoStack.
        /// </summary>
        public void ClearAll() => _changes.Clear();
    }
}
