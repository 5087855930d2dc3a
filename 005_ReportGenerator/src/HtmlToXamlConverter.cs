/*
 * Parses the HTML with HtmlAgilityPack and builds the XAML as a LINQ to XML tree, returned as one
 * unformatted string. ConvertHtmlToXaml makes the root and passes the document's top-level nodes
 * to AddBlocks, which sends block tags to AddBlock and gathers everything else into paragraphs
 * through AddInline. AddBlock and AddTable call AddBlocks again for sections, list items and table
 * cells, so nesting follows the HTML tree. ApplyStyle and SetColor are shared by the block and
 * inline paths, and no state is kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using HtmlAgilityPack;

namespace HTMLConverter
{
    /// <summary>
    /// Converts HTML property text into WPF flow-document XAML (a Section, or a FlowDocument), so
    /// it can be loaded with XamlReader and saved as RTF. Block tags become Paragraph, Section,
    /// List and Table; inline tags become Bold, Italic, Underline, Span, Hyperlink and LineBreak;
    /// inline CSS colour, font family, size, weight, style and underline are carried over.
    /// </summary>
    public static class HtmlToXamlConverter
    {
        /// <summary>
        /// Every element is created in this namespace, so it is declared once as the default
        /// namespace on the root and the children are written without prefixes.
        /// </summary>
        private static readonly XNamespace Xaml = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";
        private static readonly HashSet<string> SectionTags = new HashSet<string> { "div", "blockquote", "body", "html", "center", "section", "article", "form" };
        private static readonly HashSet<string> ParagraphTags = new HashSet<string> { "p", "h1", "h2", "h3", "h4", "h5", "h6", "pre", "address" };
        /// <summary>
        /// Tags whose whole content is dropped, checked in both the block and the inline path.
        /// </summary>
        private static readonly HashSet<string> SkippedTags = new HashSet<string> { "head", "script", "style", "title", "meta", "link" };

        public static string ConvertHtmlToXaml(string htmlString, bool asFlowDocument)
        {
            HtmlDocument html = new HtmlDocument();
            // A null input is treated as empty and yields just the root element.
            html.LoadHtml(htmlString ?? string.Empty);

            // xml:space="preserve" keeps the single spaces left in Run text, such as a space
            // between two bold words, from being trimmed when the XAML is parsed.
            XElement root = new XElement(Xaml + (asFlowDocument ? "FlowDocument" : "Section"),
                new XAttribute(XNamespace.Xml + "space", "preserve"));
            AddBlocks(root, html.DocumentNode.ChildNodes);
            // DisableFormatting adds no indentation, which under xml:space="preserve" would
            // otherwise turn into text.
            return root.ToString(SaveOptions.DisableFormatting);
        }

        /// <summary>
        /// Adds the nodes as blocks. Loose inline content between blocks is gathered into one
        /// paragraph; a br between blocks starts the next one.
        /// </summary>
        private static void AddBlocks(XElement blockContainer, IEnumerable<HtmlNode> nodes)
        {
            // The paragraph collecting inline content since the last block or br; null means the
            // next inline node opens a new one.
            XElement loose = null;
            foreach (HtmlNode node in nodes)
            {
                string name = node.Name.ToLowerInvariant();
                if (node.NodeType == HtmlNodeType.Comment || SkippedTags.Contains(name))
                {
                    continue;
                }

                // A br only closes the current loose paragraph and adds nothing, so two br tags in
                // a row between blocks produce no empty paragraph.
                if (node.NodeType == HtmlNodeType.Element && (IsBlock(name) || name == "br"))
                {
                    loose = null;
                    if (name != "br")
                    {
                        AddBlock(blockContainer, node, name);
                    }
                    continue;
                }

                // Whitespace-only text is dropped only while no loose paragraph is open, such as
                // the newline between two p tags; inside an open paragraph it becomes a one-space
                // Run.
                if (node.NodeType == HtmlNodeType.Text && string.IsNullOrWhiteSpace(node.InnerText) && loose == null)
                {
                    continue;
                }

                if (loose == null)
                {
                    loose = new XElement(Xaml + "Paragraph");
                    blockContainer.Add(loose);
                }
                AddInline(loose, node);
            }
        }

        private static bool IsBlock(string name)
        {
            return SectionTags.Contains(name) || ParagraphTags.Contains(name) || name == "ul" || name == "ol" || name == "table" || name == "hr";
        }

        private static void AddBlock(XElement blockContainer, HtmlNode node, string name)
        {
            if (ParagraphTags.Contains(name))
            {
                XElement paragraph = new XElement(Xaml + "Paragraph");
                // Only h1 to h6 match here. For example, h1 gives 26 - 2 * 1 = 24pt and h6 gives
                // 14pt.
                if (name.Length == 2 && name[0] == 'h')
                {
                    paragraph.SetAttributeValue("FontWeight", "Bold");
                    paragraph.SetAttributeValue("FontSize", (26 - 2 * (name[1] - '0')).ToString(CultureInfo.InvariantCulture) + "pt");
                }
                // Styles are applied after the heading defaults, so an inline font-size or
                // font-weight overrides them.
                ApplyStyle(paragraph, node);
                foreach (HtmlNode child in node.ChildNodes)
                {
                    AddInline(paragraph, child);
                }
                blockContainer.Add(paragraph);
            }
            else if (SectionTags.Contains(name))
            {
                XElement section = new XElement(Xaml + "Section");
                ApplyStyle(section, node);
                AddBlocks(section, node.ChildNodes);
                blockContainer.Add(section);
            }
            else if (name == "ul" || name == "ol")
            {
                XElement list = new XElement(Xaml + "List", new XAttribute("MarkerStyle", name == "ol" ? "Decimal" : "Disc"));
                // Only direct li children become items; text or other tags placed straight inside
                // ul or ol are dropped.
                foreach (HtmlNode item in node.ChildNodes.Where(c => c.Name.Equals("li", StringComparison.OrdinalIgnoreCase)))
                {
                    XElement listItem = new XElement(Xaml + "ListItem");
                    AddBlocks(listItem, item.ChildNodes);
                    // An empty li still gets an empty Paragraph, so every ListItem holds at least
                    // one block.
                    if (!listItem.HasElements)
                    {
                        listItem.Add(new XElement(Xaml + "Paragraph"));
                    }
                    list.Add(listItem);
                }
                blockContainer.Add(list);
            }
            else if (name == "table")
            {
                AddTable(blockContainer, node);
            }
            else if (name == "hr")
            {
                blockContainer.Add(new XElement(Xaml + "Paragraph", new XAttribute("BorderBrush", "Black"), new XAttribute("BorderThickness", "0,0,0,1")));
            }
        }

        private static void AddTable(XElement blockContainer, HtmlNode node)
        {
            // Rows are the tr descendants whose nearest table ancestor is this table, which also
            // takes rows inside thead or tbody but leaves rows of nested tables to the AddBlocks
            // call for their cell.
            List<HtmlNode> rows = node.Descendants("tr").Where(r => r.Ancestors("table").FirstOrDefault() == node).ToList();
            // The column count is the widest row with colspan counted. For example, a row with one
            // cell of colspan 2 and one plain cell gives 3; a colspan of 0 or below counts as 1,
            // and no rows gives 0 columns.
            int columns = rows.Count == 0 ? 0 : rows.Max(r => r.ChildNodes.Where(c => c.Name == "td" || c.Name == "th").Sum(c => Math.Max(1, c.GetAttributeValue("colspan", 1))));

            XElement table = new XElement(Xaml + "Table", new XAttribute("CellSpacing", "0"));
            XElement tableColumns = new XElement(Xaml + "Table.Columns");
            for (int i = 0; i < columns; i++)
            {
                tableColumns.Add(new XElement(Xaml + "TableColumn"));
            }
            table.Add(tableColumns);

            XElement group = new XElement(Xaml + "TableRowGroup");
            foreach (HtmlNode row in rows)
            {
                XElement tableRow = new XElement(Xaml + "TableRow");
                foreach (HtmlNode cell in row.ChildNodes.Where(c => c.Name == "td" || c.Name == "th"))
                {
                    XElement tableCell = new XElement(Xaml + "TableCell",
                        new XAttribute("BorderBrush", "Black"), new XAttribute("BorderThickness", "1"), new XAttribute("Padding", "2"));
                    // A colspan of 1 or less writes no ColumnSpan.
                    int span = cell.GetAttributeValue("colspan", 1);
                    if (span > 1)
                    {
                        tableCell.SetAttributeValue("ColumnSpan", span);
                    }
                    if (cell.Name == "th")
                    {
                        tableCell.SetAttributeValue("FontWeight", "Bold");
                    }
                    AddBlocks(tableCell, cell.ChildNodes);
                    // An empty cell gets an empty Paragraph so it still holds a block.
                    if (!tableCell.HasElements)
                    {
                        tableCell.Add(new XElement(Xaml + "Paragraph"));
                    }
                    tableRow.Add(tableCell);
                }
                group.Add(tableRow);
            }
            table.Add(group);
            blockContainer.Add(table);
        }

        private static void AddInline(XElement inlineContainer, HtmlNode node)
        {
            if (node.NodeType == HtmlNodeType.Text)
            {
                // Entities are decoded, then every run of whitespace becomes one space, so "a\n
                // b" becomes "a b" and whitespace-only text becomes a single-space Run.
                string text = Regex.Replace(HtmlEntity.DeEntitize(node.InnerText), @"\s+", " ");
                if (text.Length > 0)
                {
                    inlineContainer.Add(new XElement(Xaml + "Run", text));
                }
                return;
            }

            // Comments and other non-element nodes add nothing.
            if (node.NodeType != HtmlNodeType.Element)
            {
                return;
            }

            string name = node.Name.ToLowerInvariant();
            if (SkippedTags.Contains(name))
            {
                return;
            }
            if (name == "br")
            {
                inlineContainer.Add(new XElement(Xaml + "LineBreak"));
                return;
            }

            // Tags not listed here, including font, span and any block tag met inside inline
            // content, become a Span so their children are still kept.
            XElement inline;
            switch (name)
            {
                case "b":
                case "strong":
                    inline = new XElement(Xaml + "Bold");
                    break;
                case "i":
                case "em":
                    inline = new XElement(Xaml + "Italic");
                    break;
                case "u":
                    inline = new XElement(Xaml + "Underline");
                    break;
                case "a":
                    Uri uri;
                    // Only an absolute href becomes a Hyperlink, written in its escaped
                    // AbsoluteUri form; a relative or missing href leaves the link text in a plain
                    // Span.
                    inline = Uri.TryCreate(node.GetAttributeValue("href", string.Empty), UriKind.Absolute, out uri)
                        ? new XElement(Xaml + "Hyperlink", new XAttribute("NavigateUri", uri.AbsoluteUri))
                        : new XElement(Xaml + "Span");
                    break;
                case "sup":
                    inline = new XElement(Xaml + "Span", new XAttribute("BaselineAlignment", "Superscript"));
                    break;
                case "sub":
                    inline = new XElement(Xaml + "Span", new XAttribute("BaselineAlignment", "Subscript"));
                    break;
                default:
                    inline = new XElement(Xaml + "Span");
                    break;
            }

            if (name == "font")
            {
                SetColor(inline, node.GetAttributeValue("color", null));
                string face = node.GetAttributeValue("face", null);
                if (!string.IsNullOrWhiteSpace(face))
                {
                    // Only the first family in a list is kept, with quotes removed: "'Times New
                    // Roman', serif" gives Times New Roman.
                    inline.SetAttributeValue("FontFamily", face.Split(',')[0].Trim().Trim('\'', '"'));
                }
            }
            // Runs after the font attributes, so a colour or family in the style attribute
            // replaces the one from color or face.
            ApplyStyle(inline, node);

            // A block tag met inside inline content (e.g. a p inside a b) keeps its text on a new line.
            if (IsBlock(name) && inlineContainer.HasElements)
            {
                inlineContainer.Add(new XElement(Xaml + "LineBreak"));
            }
            foreach (HtmlNode child in node.ChildNodes)
            {
                AddInline(inline, child);
            }
            // The element is added after its children are filled, so the LineBreak added above
            // comes before it.
            inlineContainer.Add(inline);
        }

        /// <summary>Carries the inline CSS of the tag over to the XAML element.</summary>
        private static void ApplyStyle(XElement element, HtmlNode node)
        {
            string style = node.GetAttributeValue("style", string.Empty);
            // Declarations split on ';' are applied in order, and a later one for the same
            // property replaces the earlier value. A declaration with no colon, or one starting
            // with it, is skipped.
            foreach (string declaration in style.Split(';'))
            {
                int colon = declaration.IndexOf(':');
                if (colon <= 0)
                {
                    continue;
                }
                // Property names are lower-cased, but values below are compared exactly as
                // written.
                string property = declaration.Substring(0, colon).Trim().ToLowerInvariant();
                string value = declaration.Substring(colon + 1).Trim();
                switch (property)
                {
                    case "color":
                        SetColor(element, value);
                        break;
                    case "font-family":
                        element.SetAttributeValue("FontFamily", value.Split(',')[0].Trim().Trim('\'', '"'));
                        break;
                    case "font-size":
                        // Only a number with pt, px, in or cm is copied, such as "12pt" or
                        // "10.5px"; em, percentages and keywords such as "large" are ignored.
                        if (Regex.IsMatch(value, @"^\d+(\.\d+)?(pt|px|in|cm)$"))
                        {
                            element.SetAttributeValue("FontSize", value);
                        }
                        break;
                    case "font-weight":
                        // Only bold, 700 and bolder give Bold; any other value, including 600 or
                        // 900, sets Normal.
                        element.SetAttributeValue("FontWeight", value == "bold" || value == "700" || value == "bolder" ? "Bold" : "Normal");
                        break;
                    case "font-style":
                        element.SetAttributeValue("FontStyle", value == "italic" || value == "oblique" ? "Italic" : "Normal");
                        break;
                    case "text-decoration":
                        // Underline is not set on a Section, which has no TextDecorations
                        // property.
                        if (value.Contains("underline") && element.Name.LocalName != "Section")
                        {
                            element.SetAttributeValue("TextDecorations", "Underline");
                        }
                        break;
                    case "text-align":
                        // Alignment is written only on Paragraph and Section; an unrecognised
                        // value such as "start" becomes Left.
                        if (element.Name.LocalName == "Paragraph" || element.Name.LocalName == "Section")
                        {
                            element.SetAttributeValue("TextAlignment", value == "center" ? "Center" : value == "right" ? "Right" : value == "justify" ? "Justify" : "Left");
                        }
                        break;
                }
            }
        }

        /// <summary>Takes #rgb, #rrggbb, rgb(r, g, b) or a colour name.</summary>
        private static void SetColor(XElement element, string color)
        {
            if (string.IsNullOrWhiteSpace(color))
            {
                return;
            }
            // An rgb() value is rewritten as hex with each part capped at 255, so rgb(300, 0, 16)
            // becomes #FF0010.
            Match rgb = Regex.Match(color, @"rgb\(\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)\s*\)", RegexOptions.IgnoreCase);
            if (rgb.Success)
            {
                color = "#" + string.Concat(Enumerable.Range(1, 3).Select(i => Math.Min(255, int.Parse(rgb.Groups[i].Value)).ToString("X2")));
            }
            // Only #rgb, #rrggbb, #aarrggbb or a bare alphabetic word is written; anything else,
            // such as rgba() or hsl(), leaves Foreground unset.
            if (Regex.IsMatch(color, "^#([0-9a-fA-F]{3}|[0-9a-fA-F]{6}|[0-9a-fA-F]{8})$") || Regex.IsMatch(color, "^[A-Za-z]+$"))
            {
                element.SetAttributeValue("Foreground", color);
            }
        }
    }
}
