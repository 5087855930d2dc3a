/*
 * Turns model output into a Json.NET token and its compact JSON text. It tries strict JSON first,
 * then Hjson, then a structural repair that succeeds only when every closing-delimiter edit that
 * yields valid JSON agrees on one result. After a successful parse, string leaves are edited in
 * place: HTML heading elements become bold paragraphs, then characters XML cannot hold are
 * removed, and the compact JSON is rebuilt whenever either step changed something. The repair
 * scanners treat only double quotes as string delimiters and track backslash escapes inside them,
 * so braces and brackets inside string literals are never edited.
 */
using ImpressionScribe.AI.OpenAI;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace ImpressionScribe.AI
{
    /// <summary>
    /// Conservatively recovers complete model JSON objects/arrays with Hjson and small structural
    /// delimiter repairs. Ambiguous delimiter choices and unterminated strings are not
    /// converted into partial output.
    /// </summary>
    public static class JsonRepair
    {
        /// <summary>
        /// Returns true with a token, its compact JSON and a null error, or false with the last
        /// stage's message. Both post-processing passes mutate the returned token, so callers
        /// receive the converted and cleaned tree.
        /// </summary>
        public static bool TryParseRobust(
            string input,
            out JToken? token,
            out string? normalizedJson,
            out string? error)
        {
            if (!TryParseRobustCore(input, out token, out normalizedJson, out error))
                return false;

            // Heading conversion changes the token but not normalizedJson, which is rebuilt below
            // once both passes have run.
            int headingsConverted = ConvertHeadingTags(token);
            if (headingsConverted > 0)
            {
                AiDiagnosticsLog.Current?.Event("headings_converted", new Dictionary<string, object?>
                {
                    ["count"] = headingsConverted
                });
            }
            int cleaned = CleanXmlInvalidText(token);
            // Rebuild when headings changed the tree but cleaning did not; when cleaning changed
            // it the next block rebuilds instead, so normalizedJson is serialized at most once and
            // matches the mutated token.
            if (headingsConverted > 0 && cleaned == 0)
                normalizedJson = token.ToString(Formatting.None);
            if (cleaned > 0)
            {
                normalizedJson = token.ToString(Formatting.None);
                AiDiagnosticsLog.Current?.Event("text_cleaned", new Dictionary<string, object?>
                {
                    ["characters"] = cleaned
                });
            }
            return true;
        }

        // Heading markup is not a valid lesson text child, so heading tags are coerced to
        // bold paragraphs rather than failed. The \1 backreference pairs each opening tag
        // with its own closing tag.
        private static readonly Regex HeadingTag = new(
            @"<h([1-6])\b[^>]*>(.*?)</h\1\s*>",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);

        /// <summary>
        /// Rewrites each h1–h6 element found in string values as a bold paragraph and returns how
        /// many were replaced; a null token gives 0. The inner markup is kept but the heading's
        /// attributes are dropped, so "&lt;h2 class=x&gt;Intro&lt;/h2&gt;" becomes
        /// "&lt;p&gt;&lt;strong&gt;Intro&lt;/strong&gt;&lt;/p&gt;".
        /// </summary>
        public static int ConvertHeadingTags(JToken token)
        {
            if (token == null) return 0;
            int count = 0;
            // A bare value has no descendants, so it is wrapped to be checked on its own.
            IEnumerable<JToken> items = token is JContainer container
                ? container.DescendantsAndSelf()
                : new[] { token };
            // The leaves are snapshotted with ToList before any values are reassigned.
            foreach (JValue leaf in items.OfType<JValue>().ToList())
            {
                if (leaf.Type != JTokenType.String)
                    continue;

                string? value = (string?)leaf.Value;
                // Cheap prefilter: a string without "<h" cannot match the heading pattern, so the
                // regex is skipped for it.
                if (string.IsNullOrEmpty(value) ||
                    value.IndexOf("<h", StringComparison.OrdinalIgnoreCase) < 0)
                {
                    continue;
                }

                int converted = 0;
                // The lazy group with Singleline lets a heading span lines and stop at its first
                // matching close tag, so two headings in one string are replaced separately and
                // each is counted.
                string replaced = HeadingTag.Replace(value,
                    match =>
                    {
                        converted++;
                        return "<p><strong>" + match.Groups[2].Value + "</strong></p>";
                    });

                // The leaf is reassigned only when something matched, leaving other strings
                // untouched.
                if (converted > 0)
                {
                    leaf.Value = replaced;
                    count += converted;
                }
            }

            return count;
        }

        // Removes code units that are not valid XML characters: controls other than
        // TAB/LF/CR, unpaired surrogates and U+FFFE/U+FFFF. An invalid code unit between
        // two letters is replaced by an apostrophe.
        public static int CleanXmlInvalidText(JToken token)
        {
            // Walks string leaves the same way as ConvertHeadingTags and returns the total number
            // of removed code units; TryParseRobust uses that total to decide whether to
            // reserialize.
            if (token == null)
                return 0;

            int count = 0;
            IEnumerable<JToken> items = token is JContainer container
                ? container.DescendantsAndSelf()
                : new[] { token };
            foreach (JValue leaf in items.OfType<JValue>().ToList())
            {
                if (leaf.Type != JTokenType.String)
                    continue;
                string? value = (string?)leaf.Value;
                if (string.IsNullOrEmpty(value))
                    continue;
                // A per-string count of zero means the original string came back unchanged, and
                // the leaf is left alone.
                string cleaned = CleanXmlInvalidText(value, out int converted);
                if (converted == 0) continue;
                leaf.Value = cleaned;
                count += converted;
            }
            return count;
        }

        private static string CleanXmlInvalidText(string text, out int count)
        {
            count = 0;
            StringBuilder? builder = null;
            for (int i = 0; i < text.Length; i++)
            {
                char ch = text[i];

                // A valid surrogate pair is preserved without counting it as a repair.
                if (char.IsHighSurrogate(ch) && i + 1 < text.Length && char.IsLowSurrogate(text[i + 1]))
                {
                    builder?.Append(ch).Append(text[i + 1]);
                    i++;
                    continue;
                }

                // The ranges skip 0xD800–0xDFFF and stop at 0xFFFD, which is how surrogates and
                // U+FFFE/U+FFFF are excluded.
                bool validScalar = ch is '\t' or '\n' or '\r'
                    || (ch >= 0x20 && ch <= 0xd7ff)
                    || (ch >= 0xe000 && ch <= 0xfffd);
                if (validScalar)
                {
                    builder?.Append(ch);
                    continue;
                }

                // Until now builder was null and valid characters were not copied, so the prefix
                // text[0..i) is appended here.
                if (builder == null)
                    builder = new StringBuilder(text.Length).Append(text, 0, i);
                count++;
                // Neighbours are read from the original text, so two adjacent invalid units
                // between letters are both dropped with no apostrophe, since each sees the other
                // as a non-letter neighbour.
                if (i > 0 && i + 1 < text.Length && char.IsLetter(text[i - 1]) && char.IsLetter(text[i + 1]))
                    builder.Append('’');
            }

            return builder == null ? text : builder.ToString();
        }

        /// <summary>
        /// Runs the three stages in order and stops at the first success. Empty or whitespace input
        /// fails before any parser runs. When all stages fail, error holds the Hjson message,
        /// because the structural stage does not set it.
        /// </summary>
        private static bool TryParseRobustCore(
            string input,
            out JToken? token,
            out string? normalizedJson,
            out string? error)
        {
            token = null;
            normalizedJson = null;
            error = null;

            if (string.IsNullOrWhiteSpace(input))
            {
                error = "Input was empty.";
                return false;
            }

            if (TryParseStrictJson(input, out token, out normalizedJson, out error))
                return true;

            if (TryParseViaHjson(input, out token, out normalizedJson, out error))
                return true;

            if (TryRepairStructuralDelimiters(input, out token, out normalizedJson))
            {
                // The Hjson message left in error is stale once the structural repair succeeds.
                error = null;
                return true;
            }

            return false;
        }

        /// <summary>
        /// Accepts a repair only if every candidate that parses as strict JSON normalizes to the
        /// same compact text. The candidates are the balanced form of the input and the input with
        /// each closer outside strings removed, alone or with an adjacent closer. {"a":1}}
        /// succeeds, since balancing and removing either trailing brace all give {"a":1}. [[1],2]]
        /// balances to [[1],2], but removing the first ] gives [[1,2]], so it is ambiguous and
        /// returns false.
        /// </summary>
        private static bool TryRepairStructuralDelimiters(
            string input,
            out JToken? token,
            out string? normalizedJson)
        {
            token = null;
            normalizedJson = null;

            JToken? uniqueToken = null;
            string? uniqueJson = null;

            // The balanced form is recorded first and becomes the reference that every later
            // removal candidate must match.
            if (TryBalanceUnmatchedAndTrailingDelimiters(input, out string balanced)
                && !string.Equals(input, balanced, StringComparison.Ordinal)
                && !TryRecordStructuralCandidate(balanced, ref uniqueToken, ref uniqueJson))
            {
                return false;
            }

            // Uses the same quote and escape tracking as the balancer, so only delimiters outside
            // string literals are tried for removal.
            bool inString = false;
            bool escaped = false;

            for (int i = 0; i < input.Length; i++)
            {
                char ch = input[i];

                if (inString)
                {
                    if (escaped)
                    {
                        escaped = false;
                        continue;
                    }

                    if (ch == '\\')
                    {
                        escaped = true;
                        continue;
                    }

                    if (ch == '"')
                        inString = false;

                    continue;
                }

                if (ch == '"')
                {
                    inString = true;
                    continue;
                }

                if (!IsClosingDelimiter(ch))
                    continue;

                // A candidate that parses but disagrees with an earlier one fails the whole repair
                // immediately.
                if (!TryRecordStructuralCandidate(input.Remove(i, 1), ref uniqueToken, ref uniqueJson))
                    return false;

                // Dropping two adjacent closers covers output with two surplus closers in a row,
                // which no single removal can fix.
                if (i + 1 < input.Length
                    && IsClosingDelimiter(input[i + 1])
                    && !TryRecordStructuralCandidate(input.Remove(i, 2), ref uniqueToken, ref uniqueJson))
                {
                    return false;
                }
            }

            // No candidate parsed, so there is nothing to return.
            if (uniqueToken == null)
                return false;

            token = uniqueToken;
            normalizedJson = uniqueJson;
            return true;
        }

        /// <summary>
        /// Returns false only on a conflict. Unparseable candidates return true and are ignored,
        /// and a matching repeat reassigns the same result. Candidates are compared by compact
        /// serialized text, so ones differing only in whitespace count as agreeing.
        /// </summary>
        private static bool TryRecordStructuralCandidate(
            string candidate,
            ref JToken? uniqueToken,
            ref string? uniqueJson)
        {
            if (!TryParseStrictJson(candidate, out JToken candidateToken, out string candidateJson, out _))
                return true;

            if (uniqueJson != null && !string.Equals(uniqueJson, candidateJson, StringComparison.Ordinal))
                return false;

            uniqueToken = candidateToken;
            uniqueJson = candidateJson;
            return true;
        }

        // Closes unclosed arrays/objects and drops unmatched closing delimiters.
        // Mismatched delimiters and unterminated strings are rejected.
        private static bool TryBalanceUnmatchedAndTrailingDelimiters(string input, out string repaired)
        {
            // On every false return, repaired still holds the input. Example: {"a":[1,2 becomes
            // {"a":[1,2]}, a ] with nothing open is dropped, and {] returns false.
            repaired = input;

            // The stack holds the expected closer for each open container, so each closer is
            // checked against the innermost open one.
            var delimiters = new Stack<char>();
            var builder = new StringBuilder(input.Length + 8);
            bool inString = false;
            bool escaped = false;
            bool dropped = false;

            foreach (char ch in input)
            {
                if (inString)
                {
                    builder.Append(ch);
                    if (escaped)
                        escaped = false;
                    else if (ch == '\\')
                        escaped = true;
                    else if (ch == '"')
                        inString = false;
                    continue;
                }

                if (ch == '"')
                {
                    inString = true;
                    builder.Append(ch);
                    continue;
                }

                if (ch == '{')
                {
                    delimiters.Push('}');
                    builder.Append(ch);
                    continue;
                }

                if (ch == '[')
                {
                    delimiters.Push(']');
                    builder.Append(ch);
                    continue;
                }

                if (IsClosingDelimiter(ch))
                {
                    // A closer with no open container is the surplus kind and is dropped.
                    if (delimiters.Count == 0)
                    {
                        dropped = true;
                        continue;
                    }

                    if (delimiters.Peek() != ch)
                        return false;

                    delimiters.Pop();
                    builder.Append(ch);
                    continue;
                }

                builder.Append(ch);
            }

            // Closers appended after an open quote would land inside the string, so no repair is
            // produced.
            if (inString)
                return false;

            // Popping closes the innermost container first, so an open "[{" is completed with
            // "}]".
            while (delimiters.Count > 0)
            {
                builder.Append(delimiters.Pop());
                dropped = true;
            }

            // If nothing was dropped or appended, the input was already balanced, and returning
            // false keeps it from counting as a repair.
            if (!dropped)
                return false;

            repaired = builder.ToString();
            return true;
        }

        private static bool IsClosingDelimiter(char c) => c is '}' or ']';

        /// <summary>
        /// Used both as the first stage and as the check for each repair candidate. Only
        /// JsonReaderException and ArgumentException become a false return, and the Formatting.None
        /// output is the text candidates are compared by.
        /// </summary>
        private static bool TryParseStrictJson(
            string input,
            out JToken? token,
            out string? normalizedJson,
            out string? error)
        {
            token = null;
            normalizedJson = null;
            error = null;

            try
            {
                token = JToken.Parse(input);
                normalizedJson = token.ToString(Formatting.None);
                return true;
            }
            catch (Exception ex) when (ex is JsonReaderException or ArgumentException)
            {
                error = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// Hjson accepts relaxed syntax such as comments and unquoted keys. Its value is printed
        /// and reparsed by Json.NET, and an exception from either step becomes the error message.
        /// </summary>
        private static bool TryParseViaHjson(
            string input,
            out JToken? token,
            out string? normalizedJson,
            out string? error)
        {
            token = null;
            normalizedJson = null;
            error = null;

            try
            {
                string normalizedViaHjson = Hjson.HjsonValue.Parse(input).ToString();
                token = JToken.Parse(normalizedViaHjson);
                normalizedJson = token.ToString(Formatting.None);
                return true;
            }
            catch (Exception ex)
            {
                error = ex.Message;
                return false;
            }
        }
    }
}
