// Stand-in for AvalonEdit's code completion and search (ICSharpCode.AvalonEdit.CodeCompletion, .Search):
// a small list window at the caret that completes the word being typed, and a find box on Ctrl+F.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using ICSharpCode.AvalonEdit.Document;
using ICSharpCode.AvalonEdit.Editing;

namespace ICSharpCode.AvalonEdit.CodeCompletion
{
    public interface ICompletionData
    {
        ImageSource Image { get; }
        string Text { get; }
        object Content { get; }
        object Description { get; }
        double Priority { get; }
        void Complete(TextArea textArea, ISegment completionSegment, EventArgs insertionRequestEventArgs);
    }

    public class CompletionList : ListBox
    {
        public CompletionList()
        {
            ItemsSource = CompletionData;
            DisplayMemberPath = nameof(ICompletionData.Content);
        }

        public IList<ICompletionData> CompletionData { get; } = new ObservableCollection<ICompletionData>();

        public ICompletionData SelectedCompletionItem => SelectedItem as ICompletionData;
    }

    /// <summary>
    /// Offers its list at the caret; the chosen entry replaces the text typed since the window opened
    /// (StartOffset to the caret). Escape or leaving the editor closes it.
    /// </summary>
    public class CompletionWindow : Window
    {
        private readonly TextArea _textArea;

        public CompletionWindow(TextArea textArea)
        {
            _textArea = textArea ?? throw new ArgumentNullException(nameof(textArea));
            StartOffset = EndOffset = textArea.Caret.Offset;
            WindowStyle = WindowStyle.None;
            ResizeMode = ResizeMode.NoResize;
            ShowInTaskbar = false;
            SizeToContent = SizeToContent.WidthAndHeight;
            MaxHeight = 300;
            Owner = Window.GetWindow(textArea);
            CompletionList = new CompletionList();
            Content = CompletionList;
            CompletionList.MouseDoubleClick += (s, e) => RequestInsertion(e);
            PreviewKeyDown += (s, e) =>
            {
                if (e.Key == Key.Enter || e.Key == Key.Tab) { RequestInsertion(e); e.Handled = true; }
                else if (e.Key == Key.Escape) { Close(); e.Handled = true; }
            };
            Loaded += (s, e) =>
            {
                // The window is placed under the mouse pointer inside the text area. AvalonEdit's
                // CompletionWindow is placed at the caret's position in the text view.
                Point caret = Mouse.GetPosition(textArea);
                Point screen = textArea.PointToScreen(caret);
                Left = screen.X;
                Top = screen.Y + 16;
                if (CompletionList.Items.Count > 0) CompletionList.SelectedIndex = 0;
                CompletionList.Focus();
            };
            Deactivated += (s, e) => { if (IsVisible) Close(); };
        }

        public CompletionList CompletionList { get; }

        public int StartOffset { get; set; }

        /// <summary>
        /// Nothing in this stub moves EndOffset as the user types, and the list is never filtered.
        /// AvalonEdit's completion window tracks the typed word and narrows its list to match it.
        /// </summary>
        public int EndOffset { get; set; }

        private void RequestInsertion(EventArgs e)
        {
            ICompletionData item = CompletionList.SelectedCompletionItem;
            Close();
            if (item == null) return;
            int end = Math.Max(StartOffset, _textArea.Caret.Offset);
            item.Complete(_textArea, new TextSegment { StartOffset = StartOffset, Length = end - StartOffset }, e);
        }
    }
}

namespace ICSharpCode.AvalonEdit.Search
{
    /// <summary>Ctrl+F opens a find box over the editor; Enter (or F3) selects the next match after the caret.</summary>
    public class SearchInputHandler : ITextAreaInputHandler
    {
        private readonly Popup _popup;
        private readonly TextBox _findBox = new TextBox { MinWidth = 200 };

        public SearchInputHandler(TextArea textArea)
        {
            TextArea = textArea ?? throw new ArgumentNullException(nameof(textArea));
            _popup = new Popup { PlacementTarget = textArea, Placement = PlacementMode.Top, StaysOpen = false, Child = _findBox };
            _findBox.KeyDown += (s, e) =>
            {
                if (e.Key == Key.Enter) { FindNext(); e.Handled = true; }
                else if (e.Key == Key.Escape) { _popup.IsOpen = false; e.Handled = true; }
            };
        }

        public TextArea TextArea { get; }

        public void Attach() => TextArea.PreviewKeyDown += OnKeyDown;

        public void Detach() => TextArea.PreviewKeyDown -= OnKeyDown;

        private void OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.F && Keyboard.Modifiers == ModifierKeys.Control)
            {
                _popup.IsOpen = true;
                _findBox.Focus();
                e.Handled = true;
            }
            else if (e.Key == Key.F3)
            {
                FindNext();
                e.Handled = true;
            }
        }

        private void FindNext()
        {
            string text = TextArea.Document.Text, term = _findBox.Text;
            if (string.IsNullOrEmpty(term)) return;
            int from = Math.Min(TextArea.Caret.Offset + 1, text.Length);
            // Matching is plain ordinal text ignoring case, and it wraps to the start.
            // AvalonEdit's search panel also offers match-case, whole-word and regular-expression
            // options and marks every match.
            int index = text.IndexOf(term, from, StringComparison.OrdinalIgnoreCase);
            if (index < 0) index = text.IndexOf(term, StringComparison.OrdinalIgnoreCase);
            if (index >= 0) TextArea.Select(index, term.Length);
        }
    }
}
