using System.Collections.Generic;

namespace XmlIntelliSense.App.XHelper
{
    /// <summary>
    /// Reads XML text around a caret position while it is being typed, so it need not be well
    /// formed: the text is scanned tag by tag and an unfinished tag ends the scan.
    /// </summary>
    public static class XmlParser
    {
        /// <summary>
        /// The elements left open at the end of the text, outermost first.
        /// </summary>
        public static XmlElementInformation GetParentElementPath(string xml)
        {
            return ToInformation(OpenElements(xml ?? "", (xml ?? "").Length));
        }

        /// <summary>
        /// The path down to the element whose start tag holds the caret, that element included;
        /// outside a start tag, the elements open at the caret.
        /// </summary>
        public static XmlElementInformation GetActiveElementStartPath(string xml, int offset)
        {
            xml = xml ?? "";
            offset = Clamp(xml, offset);
            int start = TagStart(xml, offset - 1);
            var path = OpenElements(xml, start >= 0 ? start : offset);
            if (start >= 0 && start + 1 < xml.Length && xml[start + 1] != '/' && xml[start + 1] != '!' && xml[start + 1] != '?')
            {
                string name = ReadName(xml, start + 1);
                if (name.Length > 0)
                    path.Add(name);
            }
            return ToInformation(path);
        }

        /// <summary>
        /// The name of the element whose tag holds the given position ("" outside a tag). A closing
        /// tag gives the name without its slash; a comment gives "!--".
        /// </summary>
        public static string GetElementAtCursor(string xml, int offset)
        {
            if (string.IsNullOrEmpty(xml))
                return "";
            int start = TagStart(xml, System.Math.Min(offset, xml.Length) - 1);
            if (start < 0)
                return "";
            int nameStart = start + 1;
            if (nameStart < xml.Length && xml[nameStart] == '/')
                nameStart++;
            return ReadName(xml, nameStart);
        }

        /// <summary>
        /// True when the tag ending at the given position needs no closing tag of its own: it is a
        /// closing tag of the element, an empty-element tag ("/&gt;"), a comment, declaration or
        /// processing instruction.
        /// </summary>
        public static bool IsClosingElement(string xml, int offset, string element)
        {
            if (string.IsNullOrEmpty(xml))
                return false;
            offset = System.Math.Min(offset, xml.Length);
            int start = TagStart(xml, offset - 1);
            if (start < 0 || start + 1 >= xml.Length)
                return false;
            char first = xml[start + 1];
            if (first == '!' || first == '?')
                return true;
            if (first == '/')
                return ReadName(xml, start + 2) == element;
            return offset > 0 && xml[offset - 1] == '/';
        }

        /// <summary>
        /// True when the quote at the given position opens an attribute value: it stands inside a
        /// start tag, after "=", and no value is open there yet.
        /// </summary>
        public static bool IsAttributeValue(string xml, int offset)
        {
            if (string.IsNullOrEmpty(xml) || offset < 0 || offset >= xml.Length)
                return false;
            int start = TagStart(xml, offset - 1);
            if (start < 0)
                return false;
            ScanAttributes(xml, start, offset, out bool inValue, out _);
            if (inValue)
                return false;
            int i = offset - 1;
            while (i > start && char.IsWhiteSpace(xml[i]))
                i--;
            return xml[i] == '=';
        }

        /// <summary>
        /// The name of the attribute whose value holds the caret, or that stands just before an
        /// "=" at the caret; "" otherwise.
        /// </summary>
        public static string GetAttributeAtCursor(string xml, int offset)
        {
            if (string.IsNullOrEmpty(xml))
                return "";
            offset = Clamp(xml, offset);
            int start = TagStart(xml, offset - 1);
            if (start < 0)
                return "";
            ScanAttributes(xml, start, offset, out bool inValue, out string attribute);
            if (inValue)
                return attribute;
            int i = offset - 1;
            while (i > start && char.IsWhiteSpace(xml[i]))
                i--;
            return xml[i] == '=' ? attribute : "";
        }

        private static int Clamp(string xml, int offset) => offset < 0 ? 0 : (offset > xml.Length ? xml.Length : offset);

        /// <summary>
        /// Walks back from the given position to the '&lt;' of the tag that holds it; -1 when a
        /// '&gt;' comes first (the position is between tags).
        /// </summary>
        private static int TagStart(string xml, int position)
        {
            if (position < 0)
                return -1;
            int start = xml.LastIndexOf('<', System.Math.Min(position, xml.Length - 1));
            if (start < 0)
                return -1;
            // A '>' inside a quoted value does not end the tag.
            int end = TagEnd(xml, start + 1, position + 1);
            return end < 0 || end == position + 1 && xml[position] == '>' ? start : -1;
        }

        private static string ReadName(string xml, int index)
        {
            int end = index;
            while (end < xml.Length && !char.IsWhiteSpace(xml[end]) && xml[end] != '>' && xml[end] != '/' && xml[end] != '<' && xml[end] != '=' && xml[end] != '"' && xml[end] != '\'')
                end++;
            return index < xml.Length ? xml.Substring(index, end - index) : "";
        }

        /// <summary>
        /// Reads a start tag from its '&lt;' up to the given position and tells whether a quoted
        /// value is open there, and the last attribute name seen.
        /// </summary>
        private static void ScanAttributes(string xml, int start, int end, out bool inValue, out string attribute)
        {
            inValue = false;
            attribute = "";
            char quote = '\0';
            int i = start + 1;
            i += ReadName(xml, i).Length;
            while (i < end)
            {
                char c = xml[i];
                if (quote != '\0')
                {
                    if (c == quote)
                        quote = '\0';
                    i++;
                }
                else if (c == '"' || c == '\'')
                {
                    quote = c;
                    i++;
                }
                else if (char.IsWhiteSpace(c) || c == '=' || c == '/')
                {
                    i++;
                }
                else
                {
                    string name = ReadName(xml, i);
                    attribute = name;
                    i += System.Math.Max(1, name.Length);
                }
            }
            inValue = quote != '\0';
        }

        /// <summary>
        /// Scans the text up to the given position and returns the elements still open there.
        /// </summary>
        private static List<string> OpenElements(string xml, int end)
        {
            var open = new List<string>();
            int i = 0;
            while (i < end)
            {
                if (xml[i] != '<')
                {
                    i++;
                    continue;
                }

                int close;
                if (string.CompareOrdinal(xml, i, "<!--", 0, 4) == 0)
                    close = Find(xml, "-->", i + 4, end);
                else if (string.CompareOrdinal(xml, i, "<![CDATA[", 0, 9) == 0)
                    close = Find(xml, "]]>", i + 9, end);
                else if (string.CompareOrdinal(xml, i, "<?", 0, 2) == 0)
                    close = Find(xml, "?>", i + 2, end);
                else
                    close = TagEnd(xml, i + 1, end);

                // An unfinished tag or comment is where the caret is: stop there.
                if (close < 0)
                    break;

                if (i + 1 < xml.Length && xml[i + 1] == '/')
                {
                    string name = ReadName(xml, i + 2);
                    int index = open.LastIndexOf(name);
                    if (index >= 0)
                        open.RemoveRange(index, open.Count - index);
                }
                else if (xml[i + 1] != '!' && xml[i + 1] != '?' && xml[close - 2] != '/')
                {
                    string name = ReadName(xml, i + 1);
                    if (name.Length > 0)
                        open.Add(name);
                }
                i = close;
            }
            return open;
        }

        /// <summary>
        /// The position after the '&gt;' closing a tag, quoted values skipped; -1 if not before end.
        /// </summary>
        private static int TagEnd(string xml, int index, int end)
        {
            char quote = '\0';
            for (int i = index; i < end; i++)
            {
                char c = xml[i];
                if (quote != '\0')
                {
                    if (c == quote)
                        quote = '\0';
                }
                else if (c == '"' || c == '\'')
                    quote = c;
                else if (c == '>')
                    return i + 1;
                else if (c == '<')
                    return -1;
            }
            return -1;
        }

        private static int Find(string xml, string token, int index, int end)
        {
            int found = xml.IndexOf(token, index, System.StringComparison.Ordinal);
            return found < 0 || found + token.Length > end ? -1 : found + token.Length;
        }

        private static XmlElementInformation ToInformation(List<string> names)
        {
            var info = new XmlElementInformation();
            foreach (var name in names)
                info.Elements.Add(new XmlElementQualifiedName(name));
            return info;
        }
    }
}
