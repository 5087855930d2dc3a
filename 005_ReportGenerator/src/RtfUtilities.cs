using System;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;

namespace ReportGenerator
{
    public class RtfUtilities
    {
        /// <summary>
        /// Null, empty or whitespace input counts as empty without parsing. Otherwise the RTF is
        /// loaded into a throwaway WPF RichTextBox, which needs an STA thread, and only whitespace
        /// text counts as empty.
        /// </summary>
        public static bool IsRtfStringEmpty(string rtf)
        {
            if (string.IsNullOrWhiteSpace(rtf))
                return true;

            // Create a temporary RichTextBox for the conversion
            RichTextBox richTextBox = new RichTextBox();

            try
            {
                // Convert the RTF string to plain text
                TextRange textRange = new TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd);
                using (var ms = new MemoryStream(Encoding.UTF8.GetBytes(rtf)))
                {
                    textRange.Load(ms, DataFormats.Rtf);
                }

                // Check if the resulting plain text is empty
                return string.IsNullOrWhiteSpace(new TextRange(richTextBox.Document.ContentStart, richTextBox.Document.ContentEnd).Text);
            }
            catch
            {
                // If there is an issue with the RTF, consider it not empty
                return false;
            }
        }

        /// <summary>
        /// The first pattern removes the opening rtf1 header through the next opening brace, if no
        /// closing brace comes first, plus one trailing closing brace. Null input throws from
        /// Regex.Replace.
        /// </summary>
        public static string ExtractInnerRtfContent(string rtf)
        {
            // Strip outer {\rtf1...}
            rtf = Regex.Replace(rtf, @"^{\\rtf1[^}]*?{|}$", "");

            // Remove any font/color tables etc, if needed
            rtf = Regex.Replace(rtf, @"\\(fonttbl|colortbl|stylesheet|info)[^}]*}", "");

            // Remove any paragraph formatting tags
            rtf = Regex.Replace(rtf, @"\\(deff|ansicpg|htmautsp|ansi|ansicpg|uc|fcharset|f\d+|cf\d+|lang\d+)[^ ]*", "");

            //remove the extra spaces
            rtf     = rtf.Trim();  

            return rtf;
        }

        /// <summary>
        /// Each pattern runs on the output of the one before. The result is always wrapped in a new
        /// rtf1 group, even when nothing is left.
        /// </summary>
        public static string CleanRtfContent(string rtf)
        {
            // Remove font, color, and style tables
            rtf = Regex.Replace(rtf, @"\\(fonttbl|colortbl|stylesheet|listtable|listoverridetable)[^}]*}", "");

            // Remove redundant language and control words
            rtf = Regex.Replace(rtf, @"\\(deff|ansicpg|htmautsp|ansi|ansicpg|uc|fcharset|f\d+|cf\d+|lang\d+|pntext|pntxta|pnlvlbody|pnstart\d+)[^ ]*", "");

            // Remove paragraph resets and non-essential attributes
            rtf = Regex.Replace(rtf, @"\\pard|\\plain|\\ltrpar|\\itap\d+|\\li\d+|\\ri\d+|\\sa\d+|\\sb\d+|\\fi\d+", "");

            // Normalize paragraph breaks to single `\par`
            rtf = Regex.Replace(rtf, @"\\par\b", @"\par ");

            // Remove any leftover empty braces or artifacts
            rtf = Regex.Replace(rtf, @"{\s*}", "");

            // Wrap in a minimal RTF structure for Open XML compatibility
            return @"{\rtf1\ansi " + rtf + " }";
        }
    }
}
