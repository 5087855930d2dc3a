// Stand-in for HtmlFromXamlConverter of the WPF "HTML to XAML conversion" sample (namespace HTMLConverter),
// which Scribe's files call but the repository does not hold: turns the XAML a WPF TextRange saves
// (Section/Paragraph/Run/Span/Bold/Italic/Underline/LineBreak/List/ListItem/Hyperlink) into HTML.
// Compiled into ImpressionScribe as a linked file.
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace HTMLConverter
{
    public static class HtmlFromXamlConverter
    {
        public static string ConvertXamlToHtml(string xamlString)
        {
            if (string.IsNullOrWhiteSpace(xamlString))
                return string.Empty;
            XElement root = XElement.Parse(xamlString);
            var html = new StringBuilder();
            WriteChildren(root, html);
            return html.ToString();
        }

        private static void WriteChildren(XElement element, StringBuilder html)
        {
            foreach (XNode node in element.Nodes())
            {
                if (node is XText text)
                    html.Append(WebUtility.HtmlEncode(text.Value));
                else if (node is XElement child)
                    WriteElement(child, html);
            }
        }

        private static void WriteElement(XElement element, StringBuilder html)
        {
            string tag;
            switch (element.Name.LocalName)
            {
                case "Paragraph": tag = "p"; break;
                case "List": tag = (string)element.Attribute("MarkerStyle") == "Decimal" ? "ol" : "ul"; break;
                case "ListItem": tag = "li"; break;
                case "Bold": tag = "b"; break;
                case "Italic": tag = "i"; break;
                case "Underline": tag = "u"; break;
                case "Hyperlink": tag = "a"; break;
                case "LineBreak": html.Append("<br />"); return;
                case "Run":
                case "Span": tag = "span"; break;
                case "Table": tag = "table"; break;
                case "TableRow": tag = "tr"; break;
                case "TableCell": tag = "td"; break;
                default:
                    // Section, FlowDocument, TableRowGroup and property elements carry only their content.
                    if (!element.Name.LocalName.Contains("."))
                        WriteChildren(element, html);
                    return;
            }

            string style = Style(element);
            html.Append('<').Append(tag);
            if (tag == "a" && element.Attribute("NavigateUri") != null)
                html.Append(" href=\"").Append(WebUtility.HtmlEncode((string)element.Attribute("NavigateUri"))).Append('"');
            if (style.Length > 0)
                html.Append(" style=\"").Append(style).Append('"');
            html.Append('>');
            string text = (string)element.Attribute("Text");
            if (text != null)
                html.Append(WebUtility.HtmlEncode(text));
            WriteChildren(element, html);
            html.Append("</").Append(tag).Append('>');
        }

        /// <summary>The character formatting of an element as CSS.</summary>
        private static string Style(XElement element)
        {
            var css = new StringBuilder();
            void Add(string property, string value) { if (!string.IsNullOrEmpty(value)) css.Append(property).Append(':').Append(value).Append(';'); }
            Add("font-family", (string)element.Attribute("FontFamily"));
            string size = (string)element.Attribute("FontSize");
            if (!string.IsNullOrEmpty(size)) Add("font-size", size + "px");
            string weight = (string)element.Attribute("FontWeight");
            if (weight == "Bold" || weight == "SemiBold") Add("font-weight", "bold");
            if ((string)element.Attribute("FontStyle") == "Italic") Add("font-style", "italic");
            string decorations = (string)element.Attribute("TextDecorations");
            if (!string.IsNullOrEmpty(decorations) && decorations.Contains("Underline")) Add("text-decoration", "underline");
            string color = (string)element.Attribute("Foreground");
            if (!string.IsNullOrEmpty(color) && color.StartsWith("#")) Add("color", color.Length == 9 ? "#" + color.Substring(3) : color);
            string align = (string)element.Attribute("TextAlignment");
            if (!string.IsNullOrEmpty(align)) Add("text-align", align.ToLowerInvariant());
            return css.ToString();
        }
    }
}
