using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Threading;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// A small "my prompts" button: a popup list of named prompts that belong to a tab.
    /// "Use" drops a prompt's text into the page's message box, "Save" saves the message box's
    /// current text under a name, and rename/delete manage the saved prompts. The caller hands in
    /// the button's <see cref="Tab"/> and the message box it works with (<see cref="Target"/>).
    /// </summary>
    public partial class MyPromptsButton : UserControl
    {
        /// <summary>
        /// Setting a new box unhooks the old box's handlers in OnTargetChanged, so only one box
        /// ever drives the slash picker.
        /// </summary>
        public static readonly DependencyProperty TargetProperty =
            DependencyProperty.Register(nameof(Target), typeof(TextBox), typeof(MyPromptsButton),
                new PropertyMetadata(null, OnTargetChanged));

        public static readonly DependencyProperty TabProperty =
            DependencyProperty.Register(nameof(Tab), typeof(string), typeof(MyPromptsButton),
                new PropertyMetadata(string.Empty));

        /// <summary>The message box whose text prompts are inserted into and saved from.</summary>
        public TextBox Target
        {
            get => (TextBox)GetValue(TargetProperty);
            set => SetValue(TargetProperty, value);
        }

        /// <summary>Which tab this button serves.</summary>
        public string Tab
        {
            get => (string)GetValue(TabProperty);
            set => SetValue(TabProperty, value);
        }

        /// <summary>A row in the prompt list.</summary>
        private sealed class PromptRow
        {
            public SavedPrompt Prompt { get; set; }
            public string Name => Prompt.Name;
            public string Text => Prompt.Text;
            /// <summary>The prompt's text on one line, trimmed, for the list.</summary>
            public string Preview { get; set; }
        }

        public MyPromptsButton()
        {
            InitializeComponent();
        }

        // ---- list side ------------------------------------------------------------

        private PromptRow _renaming;  // the row being renamed in the name entry, if any

        private void OnOpenClick(object sender, RoutedEventArgs e)
        {
            ShowList();
            _popup.IsOpen = true;
        }

        private void OnPopupClosed(object sender, EventArgs e)
        {
            // Any half-finished rename or save entry is dropped when the popup closes, so it
            // reopens on the Save button.
            ShowSaveButton();
        }

        /// <summary>Fills the list from the saved prompts: this tab's prompts first, then the others.</summary>
        private void RefreshList()
        {
            var all = MyPrompts.Load();
            var tab = Tab ?? string.Empty;
            var mine = all
                .Where(p => string.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase))
                .OrderBy(p => p.Name, StringComparer.CurrentCultureIgnoreCase)
                .Select(p => new PromptRow { Prompt = p, Preview = PreviewOf(p.Text) })
                .ToList();
            var others = all
                .Where(p => !string.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase))
                .OrderBy(p => p.Tab, StringComparer.CurrentCultureIgnoreCase)
                .ThenBy(p => p.Name, StringComparer.CurrentCultureIgnoreCase)
                .Select(p => new PromptRow
                {
                    Prompt = p,
                    Preview = (string.IsNullOrWhiteSpace(p.Tab) ? string.Empty : p.Tab + " tab: ") + PreviewOf(p.Text)
                })
                .ToList();

            _tabPrompts.ItemsSource = mine;
            _otherPrompts.ItemsSource = others;
            _otherHeader.Visibility = others.Count > 0 ? Visibility.Visible : Visibility.Collapsed;
            // The empty note depends on all saved prompts, not just this tab's, so it is hidden
            // whenever any tab has prompts.
            _emptyText.Visibility = all.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
        }

        private static string PreviewOf(string text)
        {
            var oneLine = System.Text.RegularExpressions.Regex
                .Replace(text ?? string.Empty, @"\s+", " ").Trim();
            // The preview is capped at 90 characters plus an ellipsis, with trailing space removed
            // before the ellipsis.
            return oneLine.Length > 90 ? oneLine.Substring(0, 90).TrimEnd() + "…" : oneLine;
        }

        /// <summary>Shows the list with the save/name bar reset to its default state.</summary>
        private void ShowList()
        {
            _renaming = null;
            RefreshList();
            ShowSaveButton();
        }

        private void ShowSaveButton()
        {
            _namePanel.Visibility = Visibility.Collapsed;
            _saveButton.Visibility = Visibility.Visible;
        }

        /// <summary>Swaps the bar for the name entry, seeded with <paramref name="name"/>.</summary>
        private void ShowNameEntry(string label, string name, string okText)
        {
            _nameLabel.Text = label;
            _nameBox.Text = name ?? string.Empty;
            _nameOkButton.Content = okText;
            _saveButton.Visibility = Visibility.Collapsed;
            _namePanel.Visibility = Visibility.Visible;
            // The focus is deferred to Input priority so it runs after the name panel becomes
            // visible. A collapsed TextBox cannot take focus.
            Dispatcher.BeginInvoke(new Action(() =>
            {
                _nameBox.Focus();
                _nameBox.SelectAll();
            }), DispatcherPriority.Input);
        }

        /// <summary>
        /// A themed message box, shown over the open popup. The popup is held open while it's up so
        /// it doesn't close behind the dialog.
        /// </summary>
        private MessageBoxResult Ask(string text, MessageBoxButton buttons, MessageBoxImage image)
        {
            // While the dialog has focus, StaysOpen=false would close the popup. It is restored in
            // finally, even if the dialog throws.
            _popup.StaysOpen = true;
            try
            {
                return AiMessageBox.Show(this, text, "My prompts", buttons, image);
            }
            finally
            {
                _popup.StaysOpen = false;
            }
        }

        // ---- list actions ---------------------------------------------------------

        /// <summary>Puts the prompt's text in the message box.</summary>
        private void OnUsePromptClick(object sender, RoutedEventArgs e)
        {
            if (!(sender is FrameworkElement fe && fe.Tag is PromptRow row) || Target == null) return;
            var current = Target.Text ?? string.Empty;
            // The user is asked only when the box holds real text that differs from the prompt.
            // Empty or identical text is replaced silently.
            if (!string.IsNullOrWhiteSpace(current) && current != row.Text)
            {
                if (Ask("Replace the text in the message box with \"" + row.Name + "\"?",
                        MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                    return;
            }
            _popup.IsOpen = false;
            Target.Text = row.Text;
            Target.Focus();
            Target.CaretIndex = Target.Text.Length;
        }

        /// <summary>Opens the name entry to save the message box's current text under a name.</summary>
        private void OnSaveCurrentClick(object sender, RoutedEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(Target?.Text))
            {
                Ask("Type the prompt in the message box first, then save it here.",
                    MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }
            _renaming = null;
            ShowNameEntry("Name for this prompt", SuggestName(Target.Text), "Save");
        }

        /// <summary>Suggests a name: the text's first few words, on one line, capped in length.</summary>
        private static string SuggestName(string text)
        {
            var oneLine = System.Text.RegularExpressions.Regex
                .Replace(text ?? string.Empty, @"\s+", " ").Trim();
            var words = oneLine.Split(' ');
            var head = string.Join(" ", words.Take(6));
            // At most six words are kept, then the result is cut to 60 characters. Empty text
            // gives an empty name, which OK rejects.
            return head.Length > 60 ? head.Substring(0, 60).TrimEnd() : head;
        }

        private void OnRenamePromptClick(object sender, RoutedEventArgs e)
        {
            if (!(sender is FrameworkElement fe && fe.Tag is PromptRow row)) return;
            _renaming = row;
            ShowNameEntry("New name for \"" + row.Name + "\"", row.Name, "Rename");
        }

        private void OnDeletePromptClick(object sender, RoutedEventArgs e)
        {
            if (!(sender is FrameworkElement fe && fe.Tag is PromptRow row)) return;
            if (Ask("Delete the prompt \"" + row.Name + "\"?",
                    MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;
            try
            {
                MyPrompts.Delete(row.Prompt.Id);
            }
            catch (Exception ex)
            {
                Ask("The prompt could not be deleted: " + ex.Message, MessageBoxButton.OK, MessageBoxImage.Error);
            }
            // The list reloads even after a failed delete, so it always shows what is stored.
            ShowList();
        }

        private static void OnTargetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // The slash picker watches the message box: open on '/', filter as it's typed,
            // close on a pick, Escape or focus loss.
            var button = (MyPromptsButton)d;
            if (e.OldValue is TextBox oldBox)
            {
                oldBox.TextChanged -= button.OnTargetTextChanged;
                oldBox.PreviewKeyDown -= button.OnTargetPreviewKeyDown;
                oldBox.LostKeyboardFocus -= button.OnTargetLostFocus;
                oldBox.SelectionChanged -= button.OnTargetSelectionChanged;
            }
            if (e.NewValue is TextBox box)
            {
                box.TextChanged += button.OnTargetTextChanged;
                box.PreviewKeyDown += button.OnTargetPreviewKeyDown;
                box.LostKeyboardFocus += button.OnTargetLostFocus;
                box.SelectionChanged += button.OnTargetSelectionChanged;
                button._slashPopup.PlacementTarget = box;
            }
        }

        // ---- slash picker ---------------------------------------------------------

        /// <summary>A saved prompt row in the slash picker - name, a text preview, which one is highlighted.</summary>
        private sealed class SlashRow : INotifyPropertyChanged
        {
            private bool _isSelected;
            public SavedPrompt Prompt { get; set; }
            public string Name => Prompt.Name;
            public string Preview { get; set; }
            public bool IsSelected
            {
                get => _isSelected;
                set { _isSelected = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsSelected))); }
            }
            public event PropertyChangedEventHandler PropertyChanged;
        }

        private int _slashSelected;
        private List<SlashRow> _slashRows = new List<SlashRow>();
        private int _slashStart = -1;      // the caret index of the '/' that opened the picker, or -1 when closed
        private int _slashDismissedAt = -1; // a '/' the user closed with Escape, so it stays closed while that '/' is still there

        /// <summary>
        /// The index of the <c>/</c> that a slash command before the caret starts on, or -1 if
        /// there is none. A command is a <c>/</c> at the start of the box or of a line, with the
        /// caret after it on that line and at most 60 characters between them - so a <c>/</c>
        /// embedded mid-line (a date, a path) never qualifies. <paramref name="query"/> gets the
        /// text typed after the slash.
        /// </summary>
        private int SlashBeforeCaret(out string query)
        {
            query = string.Empty;
            var box = Target;
            // A non-empty selection means the user is selecting rather than typing a command, so
            // no picker is shown.
            if (box == null || box.SelectionLength > 0) return -1;
            var text = box.Text ?? string.Empty;
            var caret = box.CaretIndex;
            // A caret at 0 cannot follow a '/', and a caret past the text end would make the
            // Substring below throw.
            if (caret <= 0 || caret > text.Length) return -1;
            // LastIndexOf returns -1 when there is no earlier newline, so lineStart becomes 0 and
            // the first line is treated like any other.
            var lineStart = caret == 0 ? 0 : text.LastIndexOf('\n', caret - 1) + 1;
            if (lineStart >= text.Length || text[lineStart] != '/') return -1;
            if (caret <= lineStart) return -1;
            query = text.Substring(lineStart + 1, caret - lineStart - 1);
            // Past 60 characters the line is taken as ordinary text, e.g. "/" followed by 61
            // characters never opens the picker.
            if (query.Length > 60) return -1;
            return lineStart;
        }

        /// <summary>Opens, filters or closes the picker to match the box's text and caret.</summary>
        private void UpdateSlashPicker()
        {
            var start = SlashBeforeCaret(out var query);
            // The Escape dismissal is tied to one '/' position. Once the caret leaves that command
            // or a different '/' starts one, it is cleared and the picker can open again.
            if (start != _slashDismissedAt) _slashDismissedAt = -1;
            if (start < 0 || start == _slashDismissedAt) { CloseSlashPicker(); return; }

            var typed = query.Trim();
            var all = MyPrompts.Load();
            var tab = Tab ?? string.Empty;
            _slashRows = all
                .Where(p => typed.Length == 0
                            || p.Name.IndexOf(typed, StringComparison.CurrentCultureIgnoreCase) >= 0)
                .OrderBy(p => typed.Length > 0
                              && p.Name.StartsWith(typed, StringComparison.CurrentCultureIgnoreCase) ? 0 : 1)
                .ThenBy(p => string.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase) ? 0 : 1)
                .ThenBy(p => p.Name, StringComparer.CurrentCultureIgnoreCase)
                .Select(p => new SlashRow
                {
                    Prompt = p,
                    Preview = (string.Equals(p.Tab, tab, StringComparison.OrdinalIgnoreCase) || string.IsNullOrWhiteSpace(p.Tab)
                        ? string.Empty : p.Tab + " tab: ") + PreviewOf(p.Text)
                })
                .ToList();

            // A picker that is already open stays up with the "no match" note, but a filter that
            // matches nothing never opens a closed picker.
            if (_slashRows.Count == 0 && typed.Length > 0 && !_slashPopup.IsOpen)
            {
                CloseSlashPicker();   // typed "/xyz" with no match - leave the box alone
                return;
            }
            _slashStart = start;
            // Every refilter moves the highlight back to the first row, which is the best match:
            // names starting with the typed text, then this tab's prompts, then by name.
            _slashSelected = 0;
            for (var i = 0; i < _slashRows.Count; i++) _slashRows[i].IsSelected = (i == 0);
            _slashList.ItemsSource = _slashRows;
            _slashEmpty.Text = all.Count == 0
                ? "No saved prompts yet. Save one with the Prompts button."
                : "No saved prompt matches \"" + typed + "\".";
            _slashEmpty.Visibility = _slashRows.Count == 0 ? Visibility.Visible : Visibility.Collapsed;
            _slashScroll.Visibility = _slashRows.Count == 0 ? Visibility.Collapsed : Visibility.Visible;
            // The popup follows the box width but stays between 280 and 460, e.g. a 200-wide box
            // gives 280 and a 900-wide box gives 460.
            _slashBorder.Width = Math.Max(280, Math.Min(460, Target.ActualWidth));
            _slashScroll.ScrollToTop();
            _slashPopup.IsOpen = true;
        }

        private void CloseSlashPicker()
        {
            _slashPopup.IsOpen = false;
            _slashStart = -1;
        }

        private void MoveSlashSelection(int delta)
        {
            if (_slashRows.Count == 0) return;
            _slashRows[_slashSelected].IsSelected = false;
            // Adding Count before the modulo keeps the index non-negative, e.g. moving up from row
            // 0 of 5 gives (0 - 1 + 5) % 5 = 4.
            _slashSelected = (_slashSelected + delta + _slashRows.Count) % _slashRows.Count;
            _slashRows[_slashSelected].IsSelected = true;
            if (_slashList.ItemContainerGenerator.ContainerFromIndex(_slashSelected) is FrameworkElement row) row.BringIntoView();
        }

        /// <summary>Replaces the typed - slash plus the text typed after it - with the chosen prompt's text.</summary>
        private void InsertSlashPrompt(SlashRow row)
        {
            var box = Target;
            if (row == null || box == null || _slashStart < 0) return;
            // The caret and start are read before CloseSlashPicker resets _slashStart to -1. The
            // caret is clamped so Substring cannot run past the text.
            var caret = Math.Min(box.CaretIndex, (box.Text ?? string.Empty).Length);
            var start = _slashStart;
            CloseSlashPicker();
            var text = box.Text ?? string.Empty;
            // Setting Text raises TextChanged, which reruns UpdateSlashPicker. The picker is
            // already closed, and the new text usually has no command before the caret.
            box.Text = text.Substring(0, start) + row.Prompt.Text + text.Substring(caret);
            box.CaretIndex = start + row.Prompt.Text.Length;
            box.Focus();
        }

        private void OnTargetTextChanged(object sender, TextChangedEventArgs e)
        {
            UpdateSlashPicker();
        }

        private void OnTargetSelectionChanged(object sender, RoutedEventArgs e)
        {
            // A click (or arrow keys) moving the caret off the '/' line closes the picker.
            if (_slashPopup.IsOpen && SlashBeforeCaret(out _) != _slashStart) CloseSlashPicker();
        }

        private void OnTargetLostFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            CloseSlashPicker();
        }

        private void OnTargetPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (!_slashPopup.IsOpen) return;
            switch (e.Key)
            {
                case Key.Down:
                    MoveSlashSelection(1);
                    e.Handled = true;
                    break;
                case Key.Up:
                    MoveSlashSelection(-1);
                    e.Handled = true;
                    break;
                case Key.Tab:
                case Key.Return:
                    // With no matching rows, Tab and Return close the picker but are left
                    // unhandled, so the box still gets the keystroke.
                    if (_slashRows.Count > 0)
                    {
                        InsertSlashPrompt(_slashRows[_slashSelected]);
                        e.Handled = true;
                    }
                    else CloseSlashPicker();   // nothing matches - let the key through
                    break;
                case Key.Escape:
                    // Remembering this '/' stops the next TextChanged or refilter from reopening
                    // the picker for the same command.
                    _slashDismissedAt = _slashStart;
                    CloseSlashPicker();
                    e.Handled = true;          // Escape closes the picker, not the window
                    break;
            }
        }

        private void OnSlashRowClick(object sender, RoutedEventArgs e)
        {
            InsertSlashPrompt((sender as FrameworkElement)?.Tag as SlashRow);
        }

        private void OnNameKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                e.Handled = true;
                OnNameOkClick(sender, e);
            }
            else if (e.Key == Key.Escape)
            {
                e.Handled = true;
                ShowList();
            }
        }

        private void OnNameCancelClick(object sender, RoutedEventArgs e)
        {
            ShowList();
        }

        private void OnNameOkClick(object sender, RoutedEventArgs e)
        {
            var name = (_nameBox.Text ?? string.Empty).Trim();
            // A blank or whitespace-only name is refused, and focus is left in the box.
            if (name.Length == 0)
            {
                _nameBox.Focus();
                return;
            }
            try
            {
                if (_renaming != null)
                    MyPrompts.Rename(_renaming.Prompt.Id, name);
                else
                {
                    // Saving under an existing name in this tab replaces it - but ask first.
                    if (MyPrompts.Find(Tab, name) != null
                        && Ask("A prompt named \"" + name + "\" already exists. Replace it?",
                               MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                    {
                        _nameBox.Focus();
                        return;
                    }
                    MyPrompts.Save(Tab, name, Target?.Text ?? string.Empty);
                }
            }
            catch (Exception ex)
            {
                Ask("The prompt could not be saved: " + ex.Message, MessageBoxButton.OK, MessageBoxImage.Error);
                // On failure the name entry stays open so the user can retry or cancel.
                return;
            }
            ShowList();
        }

    }
}
