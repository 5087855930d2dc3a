using System.IO;
using HtmlAgilityPack;

namespace ReportGenerator
{
    /// <summary>
    /// Turns HTML property text into plain text for reports that show a value without formatting.
    /// </summary>
    public static class HtmlUtilities
    {
        /// <summary>
        /// Keeps the text of every node but scripts, styles and comments, with entities decoded.
        /// A paragraph starts on a new line and a br gives a line break.
        /// </summary>
        public static string ConvertToPlainText(string html)
        {
            HtmlDocument doc = new HtmlDocument();
            doc.LoadHtml(html ?? string.Empty);

            StringWriter writer = new StringWriter();
            ConvertTo(doc.DocumentNode, writer);
            writer.Flush();
            return writer.ToString();
        }

        private static void ConvertTo(HtmlNode node, TextWriter outText)
        {
            switch (node.NodeType)
            {
                case HtmlNodeType.Comment:
                    break;

                case HtmlNodeType.Document:
                    ConvertContentTo(node, outText);
                    break;

                case HtmlNodeType.Text:
                    string parentName = node.ParentNode?.Name;
                    if (parentName == "script" || parentName == "style")
                    {
                        break;
                    }
                    string text = ((HtmlTextNode)node).Text;
                    if (HtmlNode.IsOverlappedClosingElement(text))
                    {
                        break;
                    }
                    if (text.Trim().Length > 0)
                    {
                        outText.Write(HtmlEntity.DeEntitize(text));
                    }
                    break;

                case HtmlNodeType.Element:
                    switch (node.Name)
                    {
                        case "p":
                            outText.Write("\r\n");
                            break;
                        case "br":
                            outText.Write("\r\n");
                            break;
                    }
                    if (node.HasChildNodes)
                    {
                        ConvertContentTo(node, outText);
                    }
                    break;
            }
        }

        private static void ConvertContentTo(HtmlNode node, TextWriter outText)
        {
            foreach (HtmlNode child in node.ChildNodes)
            {
                ConvertTo(child, outText);
            }
        }
    }
}
