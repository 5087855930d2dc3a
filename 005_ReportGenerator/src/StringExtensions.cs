/*
 * String helpers for putting text into RTF documents; a replacement that looks like HTML is turned
 * into rich content first. The simple ReplaceIgnoreCase converts HTML to RTF through
 * HtmlToXamlConverter, a RichTextBox and TextRange.Save, then substitutes it using the custom
 * case-insensitive Replace. The width-aware overload instead converts the whole RTF source to
 * XAML, sets each top-level table's columns to an equal share of parentWidth, substitutes
 * HTML-derived XAML, and converts the result back to RTF. Both conversions go through WPF's
 * internal XamlRtfConverter, reached by reflection.
 */
using HTMLConverter;
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Markup;
using System.Xml;
using System.Xml.Linq;

namespace ReportGenerator
{
    public static class StringExtensions
    {

        public static string ReplaceIgnoreCase(this string source, string find, string replace)
        {
            #region new code RTF Support - With processing Table Widths
            // Plain text is inserted unchanged; only a replacement that matches IsHtmlText's tag
            // pattern is converted into an RTF fragment.
            string t_replace = replace;



            if (IsHtmlText(replace))
            {
                t_replace = ConvertTextToRTF(replace);
            }

            string ret = source.Replace(find, t_replace, StringComparison.OrdinalIgnoreCase);


            #endregion new code RTF Support - With processing Table Widths with commands processing for tables and lists.

            if (ret != null) return ret;

            return "";
        }

        public static string ReplaceIgnoreCase(this string source, string find, string replace, bool processTypes, double parentWidth)
        {
            #region new code RTF Support - With processing Table Widths

            // A replacement with no tag skips all XAML processing and falls back to the simple
            // overload.
            if (IsHtmlText(replace))
            {
                replace = HtmlToXamlConverter.ConvertHtmlToXaml(replace, false);

                // The source is treated as RTF and turned into XAML text, so the tables can be
                // edited as XML elements.
                source = ConvertRtfToXaml(source);
                System.Xml.Linq.XDocument xDoc = System.Xml.Linq.XDocument.Parse(source, System.Xml.Linq.LoadOptions.PreserveWhitespace);
                System.Xml.Linq.XNamespace presXaml = "http://schemas.microsoft.com/winfx/2006/xaml/presentation";

                System.Xml.Linq.XElement xEle = xDoc.FirstNode as System.Xml.Linq.XElement;

                // Only Table elements that sit directly under the root element are visited; nested
                // tables keep their widths.
                var eles = xEle.Elements(presXaml + "Table");
                foreach (System.Xml.Linq.XElement ele in eles)
                {


                    // Each pass collects columns from all top-level tables, not only from `ele`,
                    // so a column can be set more than once; it receives the same value every
                    // time.
                    var itemColumns = eles.Elements(presXaml + "Table.Columns");

                    foreach (System.Xml.Linq.XElement ele1 in itemColumns)
                    {
                        var itemColumn = ele1.Elements(presXaml + "TableColumn");

                        foreach (System.Xml.Linq.XElement ele2 in itemColumn)
                        {
                            // With parentWidth 600 and 3 columns, each Width becomes "200". The
                            // invariant culture keeps "." as the decimal separator in XAML. A
                            // TableColumn without a Width attribute throws here.
                            ele2.Attribute("Width").Value = (parentWidth / itemColumn.Count()).ToString(System.Globalization.CultureInfo.InvariantCulture);
                        }


                    }

                }


                source = xDoc.ToString();

                // Substitution runs on the serialized XAML, so `find` must match the text as it
                // appears in that XAML, not as it appeared in the original RTF.
                string ret = source.Replace(find, replace, StringComparison.OrdinalIgnoreCase);


                ret = ConvertXamlToRtf(ret);
                #endregion new code RTF Support - With processing Table Widths with commands processing for tables and lists.

                if (ret != null) return ret;

                return "";
            }
            else

                return ReplaceIgnoreCase(source, find, replace);
        }


        public static bool ContainsIgnoreCase(this string source, string item)
        {
            return source.IndexOf(item, 0, StringComparison.OrdinalIgnoreCase) > -1;
        }

        /// <summary>
        /// Scans with IndexOf from just past each match and copies the unmatched spans and the
        /// replacement into a StringBuilder. Example: "aXbx" with "x" replaced by "-" under
        /// OrdinalIgnoreCase finds a match at 1 (appends "a-", resumes at 2), then at 3 (appends
        /// "b-", resumes at 4, which is the length), and returns "a-b-".
        /// </summary>
        public static string Replace(this string str, string oldValue, string newValue, StringComparison comparisonType)
        {
            // Check inputs.

            if (str == null)
            {
                // Same as original .NET C# string.Replace behavior.

                throw new ArgumentNullException(nameof(str));
            }
            if (oldValue == null)
            {
                // Same as original .NET C# string.Replace behavior.

                throw new ArgumentNullException(nameof(oldValue));
            }
            if (oldValue.Length == 0)
            {
                // Same as original .NET C# string.Replace behavior.

                throw new ArgumentException("String cannot be of zero length.");
            }

            if (str.Length == 0)
            {
                // Same as original .NET C# string.Replace behavior.

                return str;
            }

            StringBuilder resultStringBuilder = new StringBuilder(str.Length);

            // A null newValue is treated like an empty one, so each match is simply removed.
            bool isReplacementNullOrEmpty = string.IsNullOrEmpty(newValue);

            const int valueNotFound = -1;
            int foundAt;
            int startSearchFromIndex = 0;
            while ((foundAt = str.IndexOf(oldValue, startSearchFromIndex, comparisonType)) != valueNotFound)
            {
                int charsUntilReplacment = foundAt - startSearchFromIndex;
                bool isNothingToAppend = charsUntilReplacment == 0;
                if (!isNothingToAppend)
                {
                    resultStringBuilder.Append(str, startSearchFromIndex, charsUntilReplacment);
                }

                if (!isReplacementNullOrEmpty)
                {
                    resultStringBuilder.Append(newValue);
                }

                // Searching resumes after the match, so the inserted text is never rescanned and
                // overlapping matches are not found: replacing "aa" in "aaa" replaces once and
                // leaves the trailing "a".
                startSearchFromIndex = foundAt + oldValue.Length;
                if (startSearchFromIndex == str.Length)
                {
                    // It is at the end of the str text.

                    return resultStringBuilder.ToString();
                }
            }

            // Copies the tail after the last match, or the whole string when nothing matched.
            int charsUntilStrEnd = str.Length - startSearchFromIndex;
            resultStringBuilder.Append(str, startSearchFromIndex, charsUntilStrEnd);

            return resultStringBuilder.ToString();
        }


        #region RTF Support - With processing Table Widths

        public static string ConvertRtfToXaml(string rtfContent)
        {
            // XamlRtfConverter is internal to PresentationFramework, so it is looked up by name in
            // FrameworkElement's assembly and built through its non-public constructor. If the
            // type is absent, GetType returns null and the next call throws.
            Type objtype = Assembly.GetAssembly(typeof(FrameworkElement)).GetType("System.Windows.Documents.XamlRtfConverter");
            object XamlRtfConverter = Activator.CreateInstance(objtype, true);
         

            string rtfText = (string)objtype.GetMethod("ConvertRtfToXaml", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(XamlRtfConverter, new object[] { rtfContent });

            return rtfText;
        }

        public static string ConvertXamlToRtf(string rtfContent)
        {
            Type objtype = Assembly.GetAssembly(typeof(FrameworkElement)).GetType("System.Windows.Documents.XamlRtfConverter");
            object XamlRtfConverter = Activator.CreateInstance(objtype, true);
           

            // Same reflection path in the reverse direction; each call creates a new converter
            // instance.
            string rtfText = (string)objtype.GetMethod("ConvertXamlToRtf", BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.FlattenHierarchy).Invoke(XamlRtfConverter, new object[] { rtfContent });

            return rtfText;
        }

        public static string ConvertTextToRTF(this string text)
        {
            string RTFtext = HtmlToXamlConverter.ConvertHtmlToXaml(text, false);

           
            // Creating a RichTextBox is a WPF control operation, so this must run on an STA
            // thread.
            System.Windows.Controls.RichTextBox richtextbox = new System.Windows.Controls.RichTextBox();
            richtextbox.Document = GetFlowDocument(RTFtext);

            TextRange textRange = new TextRange(richtextbox.Document.ContentStart, richtextbox.Document.ContentEnd);
            // Arial at 12 is applied to the whole range before saving, overriding the fonts that
            // came from the HTML.
            textRange.ApplyPropertyValue(TextElement.FontFamilyProperty, "Arial");
            textRange.ApplyPropertyValue(TextElement.FontSizeProperty, 12.00);

            MemoryStream ms = new MemoryStream();
            textRange.Save(ms, System.Windows.DataFormats.Rtf);
            // The RTF written by TextRange.Save is decoded from the stream's bytes as UTF-8 text.
            RTFtext = Encoding.UTF8.GetString(ms.ToArray());


            return RTFtext;
        }

        public static bool IsRtfText(this string text)
        {
            // Leading whitespace is ignored, so "  {\rtf1…" counts as RTF; the prefix check is
            // case-sensitive.
            string trimmedRtf = text.TrimStart();
            if (trimmedRtf.StartsWith("{\\rtf", StringComparison.Ordinal))
                return true;
            else
                return false;
        }

        public static bool IsHtmlText(this string text)
        {
            // Matches any "<…>" run with at least one character inside, quoted parts included, so
            // plain text such as "a < b > c" is also treated as HTML.
            System.Text.RegularExpressions.Regex regEx = new System.Text.RegularExpressions.Regex("<(?:\"[^\"]*\"['\"]*|'[^']*'['\"]*|[^'\">])+>", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            System.Text.RegularExpressions.Match ma = regEx.Match(text);
            return ma.Success;
        }

        static FlowDocument GetFlowDocument(string xamlString)
        {
            // The loaded XAML must have a Section as its root; any other root makes `section`
            // null, and the loop below throws.
            Section section = XamlReader.Load(XmlReader.Create(new StringReader(xamlString))) as Section;
            FlowDocument fcFlowDocument = new FlowDocument();
            // A Block can belong to only one collection, so each one is removed from the Section
            // before it is added to the new FlowDocument.
            while (section.Blocks.Count > 0)
            {
                Block b = section.Blocks.FirstBlock;
                section.Blocks.Remove(b);
                fcFlowDocument.Blocks.Add(b);
            }
            return fcFlowDocument;
        }


        #endregion
    }
}
