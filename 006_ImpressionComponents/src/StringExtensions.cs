/*
 * Case-insensitive string helpers.
 */
using System;

namespace Impression.Components
{
    static class StringExtensions
    {
        public static string ReplaceIgnoreCase(this string source, string find, string replace)
        {
            // Replaces every occurrence, starting from the first character, using text comparison;
            // a null result from the library becomes an empty string.
            var result = Microsoft.VisualBasic.Strings.Replace(source, find, replace, 1, -1, Microsoft.VisualBasic.CompareMethod.Text);
            if (result == null)
                return "";
            return result;
        }

        public static bool ContainsIgnoreCase(this string source, string item)
        {
            return source.IndexOf(item, 0, StringComparison.OrdinalIgnoreCase) > -1;
        }
    }
}
