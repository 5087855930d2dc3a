// Stands in for RichTextBoxToolBar.RichTextBoxToolBar (the outside RichTextBoxToolBar library, not to be had here):
// a formatting toolbar for the RichTextBox that last had the keyboard focus (bold, italic, underline, lists,
// alignment, font family, font size, table grid).
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace RichTextBoxToolBar
{
    /// <summary>
    /// Builds buttons bound to the WPF editing commands, plus font, size and table selectors whose
    /// choices go to the RichTextBox that last got keyboard focus. That box is tracked, through a
    /// weak reference, by a class handler registered once for every RichTextBox. When UsePoints is
    /// set, a chosen size is multiplied by 96/72 before it is applied. Picking a table inserts an
    /// n-by-n table after the caret's paragraph, or at the end of the document, and then clears the
    /// selector.
    /// </summary>
    public class RichTextBoxToolBar : ToolBar
    {
        private static readonly double[] Sizes = { 8, 9, 10, 11, 12, 14, 16, 18, 20, 24, 28, 36, 48, 72 };
        private static WeakReference<RichTextBox> _lastFocused = new WeakReference<RichTextBox>(null);

        private readonly ComboBox _fontSelector = new ComboBox { Width = 140, IsEditable = false };
        private readonly ComboBox _fontSizeSelector = new ComboBox { Width = 50 };
        private readonly ComboBox _gridSelector = new ComboBox { Width = 60, ToolTip = "Insert table" };
        private RichTextOptions _options = new RichTextOptions();

        static RichTextBoxToolBar()
        {
            EventManager.RegisterClassHandler(typeof(RichTextBox), UIElement.GotKeyboardFocusEvent,
                new KeyboardFocusChangedEventHandler((s, e) => _lastFocused.SetTarget((RichTextBox)s)));
        }

        public RichTextBoxToolBar()
        {
            AddCommand("B", EditingCommands.ToggleBold, FontWeights.Bold, FontStyles.Normal);
            AddCommand("I", EditingCommands.ToggleItalic, FontWeights.Normal, FontStyles.Italic);
            AddCommand("U", EditingCommands.ToggleUnderline, FontWeights.Normal, FontStyles.Normal);
            Items.Add(new Separator());
            AddCommand("\u2022", EditingCommands.ToggleBullets, FontWeights.Normal, FontStyles.Normal);
            AddCommand("1.", EditingCommands.ToggleNumbering, FontWeights.Normal, FontStyles.Normal);
            Items.Add(new Separator());
            AddCommand("L", EditingCommands.AlignLeft, FontWeights.Normal, FontStyles.Normal);
            AddCommand("C", EditingCommands.AlignCenter, FontWeights.Normal, FontStyles.Normal);
            AddCommand("R", EditingCommands.AlignRight, FontWeights.Normal, FontStyles.Normal);
            AddCommand("J", EditingCommands.AlignJustify, FontWeights.Normal, FontStyles.Normal);
            Items.Add(new Separator());

            foreach (FontFamily family in Fonts.SystemFontFamilies.OrderBy(f => f.Source))
            {
                _fontSelector.Items.Add(family.Source);
            }
            _fontSelector.SelectionChanged += (s, e) =>
            {
                if (_fontSelector.SelectedItem is string source)
                {
                    Apply(TextElement.FontFamilyProperty, new FontFamily(source));
                }
            };
            _fontSizeSelector.SelectionChanged += (s, e) =>
            {
                if (_fontSizeSelector.SelectedItem is double size)
                {
                    Apply(TextElement.FontSizeProperty, _options.UsePoints ? size * 96.0 / 72.0 : size);
                }
            };
            for (int n = 1; n <= 6; n++)
            {
                _gridSelector.Items.Add(string.Format("{0} x {0}", n));
            }
            _gridSelector.SelectionChanged += (s, e) =>
            {
                if (_gridSelector.SelectedIndex >= 0)
                {
                    InsertTable(_gridSelector.SelectedIndex + 1);
                    _gridSelector.SelectedIndex = -1;
                }
            };
            Items.Add(_fontSelector);
            Items.Add(_fontSizeSelector);
            Items.Add(_gridSelector);
            SetOptions(_options);
        }

        /// <summary>Shows or hides the selectors and lists the sizes in points or pixels.</summary>
        public void SetOptions(RichTextOptions options)
        {
            _options = options ?? new RichTextOptions();
            _fontSelector.Visibility = _options.ShowFontSelector ? Visibility.Visible : Visibility.Collapsed;
            _fontSizeSelector.Visibility = _options.ShowFontSizeSelector ? Visibility.Visible : Visibility.Collapsed;
            _gridSelector.Visibility = _options.ShowGridSelector ? Visibility.Visible : Visibility.Collapsed;
            _fontSizeSelector.Items.Clear();
            foreach (double size in Sizes)
            {
                _fontSizeSelector.Items.Add(size);
            }
        }

        private void AddCommand(string label, RoutedUICommand command, FontWeight weight, FontStyle style)
        {
            Items.Add(new Button
            {
                Content = label,
                Command = command,
                ToolTip = command.Text,
                FontWeight = weight,
                FontStyle = style,
                MinWidth = 22
            });
        }

        private static RichTextBox Target()
        {
            RichTextBox box;
            return _lastFocused.TryGetTarget(out box) && box.IsLoaded ? box : null;
        }

        private static void Apply(DependencyProperty property, object value)
        {
            RichTextBox box = Target();
            if (box == null)
            {
                return;
            }
            box.Selection.ApplyPropertyValue(property, value);
            box.Focus();
        }

        private static void InsertTable(int size)
        {
            RichTextBox box = Target();
            if (box == null)
            {
                return;
            }
            var table = new Table { CellSpacing = 0, BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1) };
            var group = new TableRowGroup();
            for (int r = 0; r < size; r++)
            {
                var row = new TableRow();
                for (int c = 0; c < size; c++)
                {
                    row.Cells.Add(new TableCell(new Paragraph()) { BorderBrush = Brushes.Gray, BorderThickness = new Thickness(0.5) });
                }
                group.Rows.Add(row);
            }
            table.RowGroups.Add(group);
            for (int c = 0; c < size; c++)
            {
                table.Columns.Add(new TableColumn());
            }
            Block current = box.CaretPosition.Paragraph;
            if (current != null && current.SiblingBlocks != null)
            {
                current.SiblingBlocks.InsertAfter(current, table);
            }
            else
            {
                box.Document.Blocks.Add(table);
            }
            box.Focus();
        }
    }
}
