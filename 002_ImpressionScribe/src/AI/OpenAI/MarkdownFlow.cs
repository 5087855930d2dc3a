using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;

namespace ImpressionScribe.AI.OpenAI
{
    public static class MarkdownFlow
    {
        /// <summary>
        /// Text listing the Markdown features the renderer draws; the inline pass also handles
        /// strikethrough, links and escapes, which it does not mention.
        /// </summary>
        public const string Instruction =
            "- Your answer is shown in a chat window that formats Markdown: paragraphs, **bold**, *italic*, `code`, "
          + "bullet and numbered lists, tables with a header row, ### headings and > quotes. Use only these; no HTML, "
          + "images, footnotes or LaTeX.";

        /// <summary>
        /// Setting this on a RichTextBox replaces its whole document with the parsed Markdown.
        /// Setting null leaves the previous document in place.
        /// </summary>
        public static readonly DependencyProperty MarkdownProperty =
            DependencyProperty.RegisterAttached("Markdown", typeof(string), typeof(MarkdownFlow),
                new PropertyMetadata(null, OnTextChanged));
        public static string GetMarkdown(DependencyObject d) { return (string)d.GetValue(MarkdownProperty); }
        public static void SetMarkdown(DependencyObject d, string value) { d.SetValue(MarkdownProperty, value); }

        /// <summary>
        /// Shares OnTextChanged with Markdown but renders the lines without any parsing. If both
        /// properties are set, the one changed last decides the document.
        /// </summary>
        public static readonly DependencyProperty PlainTextProperty =
            DependencyProperty.RegisterAttached("PlainText", typeof(string), typeof(MarkdownFlow),
                new PropertyMetadata(null, OnTextChanged));
        public static string GetPlainText(DependencyObject d) { return (string)d.GetValue(PlainTextProperty); }
        public static void SetPlainText(DependencyObject d, string value) { d.SetValue(PlainTextProperty, value); }

        private static void OnTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Targets that are not a RichTextBox are ignored, as is a null new value.
            var box = d as RichTextBox;
            if (box == null || e.NewValue == null)
                return;
            Prepare(box);
            // The property that changed selects the renderer, so one handler serves both attached
            // properties.
            box.Document = e.Property == MarkdownProperty
                ? ToDocument((string)e.NewValue, box)
                : PlainDocument((string)e.NewValue, box);
        }

        /// <summary>A ready-made read-only markdown RichTextBox.</summary>
        public static RichTextBox CreateViewer(string text, bool markdown)
        {
            var box = new RichTextBox();
            Prepare(box);
            box.Document = markdown ? ToDocument(text, box) : PlainDocument(text, box);
            return box;
        }

        /// <summary>
        /// Prepare runs on every text change, so the Tag marker combined with IsReadOnly skips a
        /// box that is already set up. This keeps PassWheelOn from being subscribed again each
        /// time. A box whose read-only flag was later cleared fails the check and is configured
        /// again.
        /// </summary>
        private static void Prepare(RichTextBox box)
        {
            if (box.IsReadOnly && box.Tag as string == "markdown-flow")
                return;
            box.Tag = "markdown-flow";
            box.IsReadOnly = true;
            box.IsReadOnlyCaretVisible = false;
            box.IsDocumentEnabled = false;
            box.BorderThickness = new Thickness(0);
            box.Background = Brushes.Transparent;
            box.Padding = new Thickness(0);
            // Grow with the content instead of scrolling inside it; pass the wheel to the parent.
            box.HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled;
            box.VerticalScrollBarVisibility = ScrollBarVisibility.Disabled;
            box.PreviewMouseWheel += PassWheelOn;
        }

        /// <summary>
        /// The RichTextBox's own scroll viewer would otherwise swallow wheel input even with its
        /// scroll bars disabled. Marking the preview event handled stops that. A fresh MouseWheel
        /// event is then raised on the nearest UIElement ancestor, so an enclosing ScrollViewer
        /// scrolls instead. Events already handled elsewhere pass through untouched.
        /// </summary>
        private static void PassWheelOn(object sender, MouseWheelEventArgs e)
        {
            if (e.Handled || !(sender is UIElement element))
                return;
            e.Handled = true;
            // The walk skips visual-tree nodes that are not UIElements. If no UIElement ancestor
            // exists, the wheel input is dropped.
            DependencyObject parent = VisualTreeHelper.GetParent(element);
            while (parent != null && !(parent is UIElement))
                parent = VisualTreeHelper.GetParent(parent);
            (parent as UIElement)?.RaiseEvent(new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender
            });
        }

        /// <summary>
        /// Freezing makes each brush read-only, so the single static instance can be shared by
        /// every document and element built here.
        /// </summary>
        private static Brush Frozen(Color color)
        {
            var brush = new SolidColorBrush(color);
            brush.Freeze();
            return brush;
        }

        /// <summary>
        /// PagePadding is zeroed so the text sits flush in the box. Font family, size and
        /// foreground are bound to the host control, so the document follows the host's styling
        /// even when it changes later. With no host, FlowDocument defaults apply.
        /// </summary>
        private static FlowDocument NewDocument(Control host)
        {
            var doc = new FlowDocument
            {
                PagePadding = new Thickness(0),
                TextAlignment = TextAlignment.Left,
            };
            if (host != null)
            {
                doc.SetBinding(FlowDocument.FontFamilyProperty, new Binding("FontFamily") { Source = host });
                doc.SetBinding(FlowDocument.FontSizeProperty, new Binding("FontSize") { Source = host });
                doc.SetBinding(FlowDocument.ForegroundProperty, new Binding("Foreground") { Source = host });
            }
            return doc;
        }

        /// <summary>
        /// Produces a single paragraph with a LineBreak between lines. For example, "a\r\nb"
        /// becomes Run "a", LineBreak, Run "b". Null or empty text yields one empty Run.
        /// </summary>
        public static FlowDocument PlainDocument(string text, Control host = null)
        {
            FlowDocument doc = NewDocument(host);
            var paragraph = new Paragraph { Margin = new Thickness(0) };
            string[] lines = (text ?? string.Empty).Replace("\r\n", "\n").Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0)
                    paragraph.Inlines.Add(new LineBreak());
                paragraph.Inlines.Add(new Run(lines[i]));
            }
            doc.Blocks.Add(paragraph);
            return doc;
        }

        public static FlowDocument ToDocument(string markdown, Control host = null)
        {
            FlowDocument doc = NewDocument(host);
            // Each tab becomes one space, so a tab-indented list item counts as indent 1 when
            // ListMarker measures leading whitespace.
            foreach (Block block in Blocks((markdown ?? string.Empty).Replace("\r\n", "\n")
                                                                      .Replace('\t', ' ').Split('\n')))
                doc.Blocks.Add(block);
            // Empty input still gets one empty paragraph, so FirstBlock and LastBlock below are
            // never null.
            if (doc.Blocks.Count == 0)
                doc.Blocks.Add(new Paragraph { Margin = new Thickness(0) });
            Block first = doc.Blocks.FirstBlock, last = doc.Blocks.LastBlock;
            // Only the outer edges are trimmed, so the content sits flush with the box. For
            // example, a leading heading's margin (0,10,0,4) becomes (0,0,0,4).
            first.Margin = new Thickness(first.Margin.Left, 0, first.Margin.Right, first.Margin.Bottom);
            last.Margin = new Thickness(last.Margin.Left, last.Margin.Top, last.Margin.Right, 0);
            return doc;
        }

        private static readonly Brush Line = Frozen(Color.FromRgb(0xD5, 0xDE, 0xE3));
        private static readonly Brush Tint = Frozen(Color.FromRgb(0xF3, 0xF6, 0xF8));
        private static readonly Brush Muted = Frozen(Color.FromRgb(0x5E, 0x6F, 0x7A));
        /// <summary>
        /// Consolas is tried first, with Courier New as the fallback for code spans and code
        /// blocks.
        /// </summary>
        private static readonly FontFamily Mono = new FontFamily("Consolas, Courier New");

        /// <summary>
        /// Group 1 records which fence kind opened the block, so a ~~~ block is closed only by ~~~
        /// and never by ```.
        /// </summary>
        private static readonly Regex Fence = new Regex(@"^\s*(```|~~~)", RegexOptions.CultureInvariant);
        /// <summary>
        /// Leading whitespace after the hashes is required, so "#tag" stays a paragraph. Group 2 is
        /// the text without closing hashes: "## Title ##" yields "Title". The level is not used.
        /// </summary>
        private static readonly Regex Heading = new Regex(@"^\s{0,3}(#{1,6})\s+(.*?)\s*#*\s*$", RegexOptions.CultureInvariant);
        /// <summary>
        /// Matches three or more of the same character, optionally spaced, such as "---" or "* *
        /// *". Blocks tests it before ListMarker, so "* * *" becomes a rule rather than a list
        /// item.
        /// </summary>
        private static readonly Regex Rule = new Regex(@"^\s{0,3}([-*_])(\s*\1){2,}\s*$", RegexOptions.CultureInvariant);
        /// <summary>
        /// Group 1 holds the indent, group 3 the digits of an ordered marker, and group 4 the item
        /// text. For example, "  2) foo" gives indent 2, ordered, number 2, text "foo".
        /// </summary>
        private static readonly Regex ListMarker = new Regex(@"^(\s*)([-*+]|(\d{1,9})[.)])\s+(.*)$", RegexOptions.CultureInvariant);
        private static readonly Regex Quote = new Regex(@"^\s{0,3}>\s?(.*)$", RegexOptions.CultureInvariant);
        /// <summary>
        /// Matches a separator row such as "|:--|--:|". A bare "---" also matches, which is why
        /// callers additionally require a '|' in the line above.
        /// </summary>
        private static readonly Regex TableRule = new Regex(@"^\s*\|?\s*:?-+:?\s*(\|\s*:?-+:?\s*)*\|?\s*$", RegexOptions.CultureInvariant);

        /// <summary>Inline spans only; block elements are handled by the line pass. Code first, longest markers first.</summary>
        private static readonly Regex Token = new Regex(
            @"(?<tick>`+)(?<code>.+?)\k<tick>|" +
            @"\*\*\*(?<bi>[^*].*?)\*\*\*|" +
            @"\*\*(?<b>[^*].*?)\*\*|" +
            @"(?<![\w_])__(?<b2>[^_].*?)__(?![\w_])|" +
            @"(?<![\w*])\*(?<i>[^*\s](?:[^*]*?[^*\s])?)\*(?![\w*])|" +
            @"(?<![\w_])_(?<i2>[^_\s](?:[^_]*?[^_\s])?)_(?![\w_])|" +
            @"~~(?<s>.+?)~~|" +
            @"\[(?<text>[^\]]+)\]\((?<url>[^)\s]+)(?:\s+""[^""]*"")?\)|" +
            @"<br\s*/?>|" +
            @"\\(?<esc>[\\`*_{}\[\]()#+\-.!|>~])",
            RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

        /// <summary>The block pass over lines; terminates for any input because every step consumes a line.</summary>
        private static IEnumerable<Block> Blocks(string[] lines)
        {
            // The order of tests matters: blank, fence, heading, rule, table, quote, list, then
            // paragraph. Each branch advances i by at least one line.
            int i = 0;
            while (i < lines.Length)
            {
                string line = lines[i];
                if (line.Trim().Length == 0)
                {
                    i++;
                }
                else if (Fence.IsMatch(line))
                {
                    // An unclosed fence swallows the rest of the input. Any info string on the
                    // opening line, such as a language name, is dropped because that line is never
                    // added to the code.
                    string fence = Fence.Match(line).Groups[1].Value;
                    var code = new List<string>();
                    i++;
                    while (i < lines.Length && !lines[i].TrimStart().StartsWith(fence, StringComparison.Ordinal))
                        code.Add(lines[i++]);
                    // This steps past the closing fence; when the fence was unclosed, it simply
                    // moves past the end of the array, which ends the outer loop.
                    i++;
                    yield return CodeBlock(code);
                }
                else if (Heading.Match(line) is Match heading && heading.Success)
                {
                    // Every heading level gets this same semi-bold style at the normal font size.
                    var paragraph = new Paragraph
                    {
                        Margin = new Thickness(0, 10, 0, 4),
                        FontWeight = FontWeights.SemiBold,
                    };
                    AddInlines(paragraph.Inlines, heading.Groups[2].Value);
                    i++;
                    yield return paragraph;
                }
                else if (Rule.IsMatch(line))
                {
                    i++;
                    // The rule is an empty paragraph whose bottom border draws the line. FontSize
                    // 2 shrinks its line height so that only the border shows.
                    yield return new Paragraph
                    {
                        Margin = new Thickness(0, 6, 0, 8),
                        BorderBrush = Line,
                        BorderThickness = new Thickness(0, 0, 0, 1),
                        FontSize = 2,
                    };
                }
                else if (line.Contains("|") && i + 1 < lines.Length && TableRule.IsMatch(lines[i + 1]) &&
                         lines[i + 1].Contains("-"))
                {
                    // The table is the header line, the separator, and then every following
                    // non-blank line that contains '|'. The first line without a pipe ends it.
                    var rows = new List<string> { line };
                    string rule = lines[i + 1];
                    i += 2;
                    while (i < lines.Length && lines[i].Trim().Length > 0 && lines[i].Contains("|"))
                        rows.Add(lines[i++]);
                    yield return TableBlock(rows, rule);
                }
                else if (Quote.IsMatch(line))
                {
                    // Consecutive quote lines are stripped of "> " and parsed again by Blocks.
                    // This lets quoted headings, lists and nested quotes such as "> > x" render. A
                    // line without the marker ends the quote.
                    var quoted = new List<string>();
                    while (i < lines.Length && Quote.IsMatch(lines[i]))
                        quoted.Add(Quote.Match(lines[i++]).Groups[1].Value);
                    var inner = new Section
                    {
                        Margin = new Thickness(0, 0, 0, 8),
                        Padding = new Thickness(10, 0, 0, 0),
                        BorderBrush = Line,
                        BorderThickness = new Thickness(3, 0, 0, 0),
                        Foreground = Muted,
                    };
                    foreach (Block block in Blocks(quoted.ToArray()))
                        inner.Blocks.Add(block);
                    yield return inner;
                }
                else if (ListMarker.IsMatch(line))
                {
                    // Marker lines become entries. A non-blank line that is indented, or does not
                    // start another block, is appended to the previous item. A blank line is
                    // skipped only when a marker line follows it, which keeps loose lists
                    // together. items is never empty at the append, because the first line here
                    // always matches ListMarker.
                    var items = new List<ListEntry>();
                    while (i < lines.Length)
                    {
                        Match match = ListMarker.Match(lines[i]);
                        if (match.Success)
                        {
                            items.Add(new ListEntry
                            {
                                Indent = match.Groups[1].Value.Length,
                                Ordered = match.Groups[3].Success,
                                Number = match.Groups[3].Success
                                    ? int.Parse(match.Groups[3].Value, CultureInfo.InvariantCulture) : 0,
                                Text = match.Groups[4].Value,
                            });
                            i++;
                        }
                        else if (lines[i].Trim().Length > 0 &&
                                 (lines[i].StartsWith(" ", StringComparison.Ordinal) || !StartsBlock(lines, i)))
                        {
                            // The "\n" separator is later rendered by AddInlines as a LineBreak
                            // inside the item.
                            items[items.Count - 1].Text += "\n" + lines[i].Trim();
                            i++;
                        }
                        else if (lines[i].Trim().Length == 0 && i + 1 < lines.Length &&
                                 ListMarker.IsMatch(lines[i + 1]))
                        {
                            i++;
                        }
                        else
                        {
                            break;
                        }
                    }
                    // A ListBlock call stops at a change between ordered and bulleted items at its
                    // own level, so this loop yields one List per run. For example, "- a" followed
                    // by "1. b" yields two lists.
                    int index = 0;
                    while (index < items.Count)
                        yield return ListBlock(items, ref index, items[index].Indent);
                }
                else
                {
                    var paragraphLines = new List<string>();
                    // The first line is always taken, which guarantees progress. Later lines stop
                    // at a blank line or anything that starts another block. Kept lines are
                    // trimmed and joined with "\n", so source line breaks stay visible.
                    while (i < lines.Length && lines[i].Trim().Length > 0 &&
                           (paragraphLines.Count == 0 || !StartsBlock(lines, i)))
                        paragraphLines.Add(lines[i++].Trim());
                    var paragraph = new Paragraph { Margin = new Thickness(0, 0, 0, 8) };
                    AddInlines(paragraph.Inlines, string.Join("\n", paragraphLines));
                    yield return paragraph;
                }
            }
        }

        /// <summary>
        /// Indent counts leading spaces, with tabs already turned into spaces. Number is 0 and
        /// unused for bulleted entries.
        /// </summary>
        private sealed class ListEntry
        {
            public int Indent;
            public bool Ordered;
            public int Number;
            public string Text;
        }

        /// <summary>
        /// Mirrors the block tests in Blocks, apart from blank lines. It decides whether a line
        /// ends a paragraph or a list continuation.
        /// </summary>
        private static bool StartsBlock(string[] lines, int i)
        {
            string line = lines[i];
            return Fence.IsMatch(line) || Heading.IsMatch(line) || Rule.IsMatch(line) ||
                   Quote.IsMatch(line) || ListMarker.IsMatch(line) ||
                   (line.Contains("|") && i + 1 < lines.Length && TableRule.IsMatch(lines[i + 1]) &&
                    lines[i + 1].Contains("-"));
        }

        /// <summary>
        /// Code lines are kept verbatim with no inline parsing, so asterisks and backticks inside
        /// them show literally.
        /// </summary>
        private static Block CodeBlock(List<string> code)
        {
            var paragraph = new Paragraph
            {
                Margin = new Thickness(0, 0, 0, 8),
                Padding = new Thickness(8, 6, 8, 6),
                Background = Tint,
                FontFamily = Mono,
            };
            for (int i = 0; i < code.Count; i++)
            {
                if (i > 0)
                    paragraph.Inlines.Add(new LineBreak());
                paragraph.Inlines.Add(new Run(code[i]));
            }
            return paragraph;
        }

        /// <summary>
        /// Consumes entries from index onward at the given indent and advances index past them. A
        /// deeper entry following an existing item becomes a nested List inside that item. For
        /// example, indents 0, 2, 0 for "- a", "  - b", "- c" give a list of a and c, with b nested
        /// under a. Only the first number sets StartIndex: "3. x", "7. y" display as 3 and 4.
        /// </summary>
        private static List ListBlock(List<ListEntry> items, ref int index, int indent)
        {
            ListEntry first = items[index];
            var list = new List
            {
                MarkerStyle = first.Ordered ? TextMarkerStyle.Decimal : TextMarkerStyle.Disc,
                Margin = new Thickness(0, 0, 0, 8),
                Padding = new Thickness(22, 0, 0, 0),
            };
            if (first.Ordered && first.Number > 1)
                list.StartIndex = first.Number;
            ListItem current = null;
            while (index < items.Count)
            {
                ListEntry item = items[index];
                // Breaking only once the list has items ensures every call consumes at least one
                // entry, so the callers' loops always advance.
                if (list.ListItems.Count > 0 && item.Indent < indent)
                    break;
                if (current != null && item.Indent > indent)
                {
                    List nested = ListBlock(items, ref index, item.Indent);
                    nested.Margin = new Thickness(0, 2, 0, 2);
                    current.Blocks.Add(nested);
                }
                else if (list.ListItems.Count > 0 && item.Ordered != first.Ordered)
                {
                    break;
                }
                else
                {
                    var paragraph = new Paragraph { Margin = new Thickness(0, 0, 0, 2) };
                    AddInlines(paragraph.Inlines, item.Text);
                    current = new ListItem(paragraph);
                    list.ListItems.Add(current);
                    index++;
                }
            }
            return list;
        }

        /// <summary>
        /// The header fixes the column count. Extra body cells are dropped and missing ones render
        /// blank.
        /// </summary>
        private static Block TableBlock(List<string> rows, string rule)
        {
            List<string> header = Cells(rows[0]);
            List<string> alignment = Cells(rule);
            int columns = header.Count;
            var body = rows.Skip(1).Select(Cells).ToList();
            // The table draws the top and left borders and each cell draws its right and bottom,
            // which together form a full grid with no doubled lines at zero cell spacing.
            var table = new Table
            {
                CellSpacing = 0,
                Margin = new Thickness(0, 2, 0, 10),
                BorderBrush = Line,
                BorderThickness = new Thickness(1, 1, 0, 0),
            };
            for (int c = 0; c < columns; c++)
            {
                // Star widths follow the longest raw cell text in each column, Markdown markers
                // included, clamped to the range 4 to 40. For example, longest lengths of 2, 10
                // and 80 give stars of 4, 10 and 40.
                int widest = new[] { header }.Concat(body)
                                             .Select(r => c < r.Count ? r[c].Length : 0)
                                             .DefaultIfEmpty(0).Max();
                table.Columns.Add(new TableColumn
                {
                    Width = new GridLength(Math.Max(4, Math.Min(40, widest)), GridUnitType.Star),
                });
            }
            var group = new TableRowGroup();
            group.Rows.Add(TableRow(header, alignment, columns, header: true));
            foreach (List<string> row in body)
                group.Rows.Add(TableRow(row, alignment, columns, header: false));
            table.RowGroups.Add(group);
            return table;
        }

        /// <summary>
        /// Every row gets exactly `columns` cells. Only the header row is tinted and semi-bold.
        /// </summary>
        private static TableRow TableRow(List<string> cells, List<string> aligns, int columns, bool header)
        {
            var row = new TableRow();
            if (header)
            {
                row.Background = Tint;
                row.FontWeight = FontWeights.SemiBold;
            }
            for (int c = 0; c < columns; c++)
            {
                var paragraph = new Paragraph
                {
                    Margin = new Thickness(0),
                    TextAlignment = Alignment(c < aligns.Count ? aligns[c] : string.Empty),
                };
                AddInlines(paragraph.Inlines, c < cells.Count ? cells[c] : string.Empty);
                row.Cells.Add(new TableCell(paragraph)
                {
                    Padding = new Thickness(6, 3, 6, 3),
                    BorderBrush = Line,
                    BorderThickness = new Thickness(0, 0, 1, 1),
                });
            }
            return row;
        }

        /// <summary>
        /// ":--" or "---" aligns left, "--:" aligns right, and ":-:" centres. A missing separator
        /// cell arrives as an empty string and gives left alignment.
        /// </summary>
        private static TextAlignment Alignment(string rule)
        {
            rule = rule.Trim();
            bool left = rule.StartsWith(":", StringComparison.Ordinal);
            bool right = rule.EndsWith(":", StringComparison.Ordinal);
            return left && right ? TextAlignment.Center :
                   right ? TextAlignment.Right : TextAlignment.Left;
        }

        /// <summary>
        /// One outer pipe is removed at each end, unless the trailing one is escaped. The remaining
        /// text is split on unescaped pipes, and each cell is trimmed and unescaped. For example,
        /// "| a | b\|c |" yields "a" and "b|c". A row with no inner pipes yields one cell.
        /// </summary>
        private static List<string> Cells(string row)
        {
            string text = row.Trim();
            if (text.StartsWith("|", StringComparison.Ordinal))
                text = text.Substring(1);
            if (text.EndsWith("|", StringComparison.Ordinal) && !text.EndsWith(@"\|", StringComparison.Ordinal))
                text = text.Substring(0, text.Length - 1);
            var cells = new List<string>();
            int start = 0;
            for (int i = 0; i < text.Length; i++)
            {
                if (text[i] == '|' && (i == 0 || text[i - 1] != '\\'))
                {
                    cells.Add(text.Substring(start, i - start).Trim().Replace(@"\|", "|"));
                    start = i + 1;
                }
            }
            cells.Add(text.Substring(start).Trim().Replace(@"\|", "|"));
            return cells;
        }

        // ----------------------------------------------------------------- inline formatting

        private static void AddInlines(InlineCollection target, string text)
        {
            // Each line is parsed on its own, so spans never cross a line break. In "**a\nb**" the
            // asterisks stay literal.
            string[] lines = (text ?? string.Empty).Split('\n');
            for (int i = 0; i < lines.Length; i++)
            {
                if (i > 0)
                    target.Add(new LineBreak());
                AddLine(target, lines[i]);
            }
        }

        /// <summary>
        /// Token matches do not overlap and are scanned left to right, so the order of the
        /// alternatives settles conflicts. Code comes first, which keeps "`**x**`" literal. Text
        /// between matches becomes plain runs. The inner text of each emphasis match is parsed
        /// again, so "**see `x`**" yields a Bold holding a plain run and a code run.
        /// </summary>
        private static void AddLine(InlineCollection target, string text)
        {
            int position = 0;
            foreach (Match match in Token.Matches(text))
            {
                if (match.Index > position)
                    target.Add(new Run(text.Substring(position, match.Index - position)));
                position = match.Index + match.Length;
                if (match.Groups["code"].Success)
                {
                    // A longer tick run lets a single tick appear inside the code. For example,
                    // "`` a`b ``" gives code "a`b" after trimming.
                    target.Add(new Run(match.Groups["code"].Value.Trim()) { FontFamily = Mono, Background = Tint });
                }
                else if (match.Groups["bi"].Success)
                {
                    // Bold-italic is a Bold wrapping an Italic, and the inner text is parsed into
                    // the Italic.
                    var emphasis = new Bold(new Italic());
                    AddLine(((Italic)emphasis.Inlines.FirstInline).Inlines, match.Groups["bi"].Value);
                    target.Add(emphasis);
                }
                else if (match.Groups["b"].Success || match.Groups["b2"].Success)
                {
                    var bold = new Bold();
                    AddLine(bold.Inlines, match.Groups["b"].Success ? match.Groups["b"].Value : match.Groups["b2"].Value);
                    target.Add(bold);
                }
                else if (match.Groups["i"].Success || match.Groups["i2"].Success)
                {
                    var italic = new Italic();
                    AddLine(italic.Inlines, match.Groups["i"].Success ? match.Groups["i"].Value : match.Groups["i2"].Value);
                    target.Add(italic);
                }
                else if (match.Groups["s"].Success)
                {
                    var struck = new Span { TextDecorations = TextDecorations.Strikethrough };
                    AddLine(struck.Inlines, match.Groups["s"].Value);
                    target.Add(struck);
                }
                else if (match.Groups["text"].Success)
                {
                    AddLine(target, match.Groups["text"].Value);
                    string url = match.Groups["url"].Value;
                    if (!string.Equals(url, match.Groups["text"].Value, StringComparison.OrdinalIgnoreCase))
                        target.Add(new Run(" (" + url + ")") { Foreground = Muted });
                }
                else if (match.Groups["esc"].Success)
                {
                    // The backslash is removed, so "\*" shows a literal "*" instead of starting
                    // emphasis.
                    target.Add(new Run(match.Groups["esc"].Value));
                }
                else
                {
                    // Only the <br> alternative has no named group. IgnoreCase lets "<BR/>" match
                    // as well.
                    target.Add(new LineBreak());  // <br>
                }
            }
            // Text after the last match, or the whole line when nothing matched, is added as a
            // plain run.
            if (position < text.Length)
                target.Add(new Run(text.Substring(position)));
        }
    }
}
