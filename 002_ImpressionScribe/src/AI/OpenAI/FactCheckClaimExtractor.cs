using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Web;
using System.Xml.Linq;

namespace ImpressionScribe.AI.OpenAI
{
    /// <summary>
    /// Pure text/LESSONXML -> statements step for the fact checker. No AI or WPF dependencies, so
    /// it is unit-testable in isolation.
    /// </summary>
    public static class FactCheckClaimExtractor
    {
        private const int MaxContextFieldLength = 300;
        private const int MaxContextLength = 3000;

        /// <summary>
        /// Reads a lesson from its LESSONXML tree and returns every storyboard's author-typed
        /// content as a flat list of statements.
        /// <para>
        /// Everything here is free text written to be read aloud (title, notes, action, on-
        /// screen text, the text of every table cell), so no part of the tree is skipped a
        /// priori. <paramref name="catalog"/> only says which of those pieces is prose and which
        /// (headers, labels, media) is page furniture; when it is null or empty every string
        /// field is treated as text, and reading-likeness is the only filter.
        /// </para>
        /// </summary>
        public static FactCheckClaimSet Extract(string lessonXml, FactCheckFieldCatalog catalog, ISet<string> skipSbids)
        {
            var set = new FactCheckClaimSet();

            XElement lesson;
            try
            {
                // Malformed LESSONXML yields an empty set rather than an exception, so a broken
                // lesson reads as "nothing to check".
                lesson = XElement.Parse(lessonXml ?? string.Empty);
            }
            catch (Exception)
            {
                return set;
            }

            // Keyed by the normalised sentence so that curly-versus-straight quotes or reflowed
            // spacing still collapse into one statement.
            var byText = new Dictionary<string, FactCheckStatement>(StringComparer.Ordinal);
            int boardOrdinal = 0;

            foreach (XElement sb in lesson.Descendants("storyboard"))
            {
                string sbid = (string)sb.Attribute("sbid") ?? string.Empty;
                // Skipped boards do not advance boardOrdinal, so Index numbers only the boards
                // actually read.
                if (skipSbids != null && skipSbids.Contains(sbid))
                {
                    set.SkippedStoryboards++;
                    continue;
                }

                var context = new FactCheckStoryboardContext
                {
                    Index = ++boardOrdinal,
                    Sbid = sbid,
                    Title = (string)sb.Attribute("title") ?? string.Empty,
                    Type = (string)sb.Attribute("type") ?? string.Empty,
                    Category = (string)sb.Attribute("category") ?? string.Empty,
                };

                var fields = new List<Tuple<string, string, bool>>();
                var contextLines = new List<string>();

                // The ppc fields come before the child elements, so their statements get the lower
                // ids when text repeats.
                CollectFields(sb.Element("ppc"), string.Empty, false, fields, contextLines);
                foreach (XElement cec in sb.Elements("cec"))
                {
                    int index = 0;
                    foreach (XElement child in cec.Elements("ce"))
                    {
                        string label = (string)child.Attribute("name") ?? "item";
                        // A child path reads like "name[0].field"; fieldName is later taken after
                        // the last dot, so the index never reaches the catalog lookup.
                        CollectFields(child, label + "[" + (index++) + "].", true, fields, contextLines);
                    }
                }

                // Context is built from every field, including booleans and numbers, and is capped
                // at 3000 characters plus an ellipsis.
                context.Fields = Truncate(string.Join("\n", contextLines), MaxContextLength);

                // Any edit to any field of the board changes this hash and therefore every
                // statement key on it, even when the sentence itself is unchanged.
                string fieldsHash = Hash(context.Type + "\n" + context.Fields);
                bool boardAdded = false;

                foreach (Tuple<string, string, bool> field in fields)
                {
                    string path = field.Item1;
                    // With no dot in the path, LastIndexOf returns -1 and the whole path is the
                    // field name.
                    string fieldName = path.Substring(path.LastIndexOf('.') + 1);

                    if (catalog != null && catalog.IsSkipped(context.Type, fieldName, field.Item3))
                        continue;

                    FactCheckFieldCatalog.FieldInfo meta = catalog?.Find(context.Type, fieldName, field.Item3);
                    if (meta != null && !meta.IsText)
                        continue;

                    string raw = field.Item2;
                    // Markers are stripped after HTML conversion, so citation brackets that were
                    // split by tags are already joined when the regexes run.
                    string plain = StripCitationMarkers(LooksLikeHtml(raw) ? HtmlToText(raw) : raw);

                    // No catalog means no labels to rely on, so require something that genuinely
                    // reads like prose. With a catalog, coverage decides and this is just a
                    // backstop for fields nobody has classified yet.
                    if (meta == null && !ReadsLikeProse(plain))
                        continue;

                    foreach (string statement in SplitStatements(plain))
                    {
                        if (!IsWorthChecking(statement))
                            continue;

                        string where = context.Title + " | " + path;
                        // The key includes the board's type and field hash, but deduplication
                        // below uses the text alone, so a repeat keeps the key of its first
                        // occurrence.
                        string key = Hash(NormalizeForMatch(statement) + "\n" + context.Type + "\n" + fieldName + "\n" + fieldsHash);

                        if (byText.TryGetValue(NormalizeForMatch(statement), out FactCheckStatement existing))
                        {
                            // The same sentence appearing on several boards is the same problem
                            // in several places, not several problems to re-check.
                            if (!existing.Locations.Contains(where))
                                existing.Locations.Add(where);
                            // A repeat adds only a location; it never marks its own board as
                            // added, so a board made only of repeats is left out of Storyboards.
                            continue;
                        }

                        // Ids are sequential, "c1", "c2" and so on, in the order of first
                        // appearance across the lesson.
                        var st = new FactCheckStatement
                        {
                            Id = "c" + (set.Statements.Count + 1),
                            Text = statement,
                            StoryboardIndex = context.Index,
                            StoryboardTitle = context.Title,
                            FieldName = path,
                            FieldDescription = meta?.Description ?? string.Empty,
                            Key = key,
                        };
                        st.Locations.Add(where);
                        byText[NormalizeForMatch(statement)] = st;
                        set.Statements.Add(st);
                        boardAdded = true;
                    }
                }

                // Only boards that contributed at least one new statement are listed, which keeps
                // the context sent downstream small.
                if (boardAdded)
                    set.Storyboards.Add(context);
            }

            return set;
        }

        /// <summary>
        /// Flattens one <c>ppc</c> or <c>cec</c> container into (path, raw value) pairs.
        /// <para>
        /// Everything that carries human-language content: every <c>stringProp</c>, every
        /// <c>cecProp</c> list (table cells, persons, glossary terms), every <c>ppcProp</c> group
        /// (a table row, an accordion button), on every board type. The catalog is consulted by
        /// the caller to decide what is page furniture; this method only skips an empty value.
        /// </para>
        /// <para>
        /// Recursive, so a cell inside a row, a person inside a group, or a term inside one is a
        /// path that names its parent rather than being silently dropped.
        /// </para>
        /// </summary>
        private static void CollectFields(XElement container, string prefix, bool isChild,
            List<Tuple<string, string, bool>> fields, List<string> contextLines)
        {
            if (container == null)
                return;

            // Element types not listed below are ignored without an error.
            foreach (XElement f in container.Elements())
            {
                string name = (string)f.Attribute("name") ?? string.Empty;
                switch (f.Name.LocalName)
                {
                    case "stringProp":
                        {
                            string value = f.Value ?? string.Empty;
                            // A whitespace-only string adds neither a field nor a context line.
                            if (value.Trim().Length == 0)
                                break;

                            fields.Add(Tuple.Create(prefix + name, value, isChild));

                            string plain = LooksLikeHtml(value) ? HtmlToText(value) : value;
                            // The context line is flattened to one line and capped at 300
                            // characters, for example "title: Tuberculosis basics".
                            contextLines.Add(prefix + name + ": " + Truncate(Regex.Replace(plain, @"\s+", " ").Trim(), MaxContextFieldLength));
                            break;
                        }
                    case "boolProp":
                    case "intProp":
                    case "floatProp":
                        // Non-text values go into the context only, never into the fields, so they
                        // can inform a verdict but are never checked themselves.
                        contextLines.Add(prefix + name + ": " + ((string)f.Attribute("value") ?? string.Empty));
                        break;
                    case "ppcProp":
                        // Nested groups keep the caller's isChild flag, so a group inside a child
                        // still counts as a child field.
                        CollectFields(f.Element("ppc"), prefix + name + ".", isChild, fields, contextLines);
                        break;
                    case "cecProp":
                        {
                            int index = 0;
                            // A cecProp with no cec element is treated as an empty list.
                            foreach (XElement child in f.Element("cec")?.Elements("ce") ?? Enumerable.Empty<XElement>())
                                CollectFields(child, prefix + name + "[" + (index++) + "].", true, fields, contextLines);
                            break;
                        }
                }
            }
        }

        /// <summary>
        /// Strips the in-app AI-builder's provenance markers: Private Use Area characters,
        /// <c>【4:9†...】</c> citation brackets, and the <c>filecite…turn0file0</c> tokens. Left in,
        /// all three would produce false positives: flagging a citation as a claim, then telling
        /// the author the AI "removed" it when their real text was never like that.
        /// </summary>
        public static string StripCitationMarkers(string s)
        {
            if (string.IsNullOrEmpty(s))
                return s ?? string.Empty;

            // The filecite tokens go first, together with any Private Use characters around them,
            // because the broad Private Use removal afterwards would break up the token run.
            s = Regex.Replace(s, "\\p{Co}*filecite\\p{Co}*(?:turn\\d+file\\d+\\p{Co}*)+", string.Empty);
            // The bracket content is limited to 80 characters, so a stray opening bracket cannot
            // swallow a long stretch of real text.
            s = Regex.Replace(s, '\u3010' + @"[^\u3011]{0,80}" + '\u3011', string.Empty);
            s = Regex.Replace(s, @"\p{Co}", string.Empty);
            // Only spaces and tabs are collapsed; line breaks are kept because SplitStatements
            // cuts on them.
            return Regex.Replace(s, @"[ \t]{2,}", " ").Trim();
        }

        /// <summary>
        /// Reliable tag detection. Running HtmlToText on plain prose with a standalone "<" / ">"
        /// (say, the "5 > 3" in a legit prose sentence) would delete the tag-shaped chars and
        /// everything up to the next ">" -- i.e. silently mutate authored content that itself has
        /// no other markup. A "<" directly followed by a letter or "/" is the only thing that can
        /// start a real tag, so this is what decides whether to enter that path at all; prose with
        /// a stray bracket is left completely untouched by the parser.
        /// </summary>
        public static bool LooksLikeHtml(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return false;
            return Regex.IsMatch(s, @"<\s*/?\s*[a-zA-Z][^>]*>", RegexOptions.CultureInvariant);
        }

        private static readonly HashSet<string> BlockTags = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "p", "div", "li", "br", "tr", "td", "th", "h1", "h2", "h3", "h4", "h5", "h6",
            "ul", "ol", "table", "blockquote",
        };

        /// <summary>
        /// Renders HTML meant for the screen as the text it shows someone hearing it: tags drop
        /// out, block boundaries open a line, entities are decoded. Asking a model to fact-check
        /// <c>token&lt;bron&gt;href="https://www.cdc.gov/tb/"&lt;/bron&gt;</c> produces nonsense,
        /// so nothing downstream ever sees markup.
        /// </summary>
        public static string HtmlToText(string html)
        {
            if (string.IsNullOrEmpty(html))
                return string.Empty;

            var doc = new HtmlAgilityPack.HtmlDocument();
            doc.LoadHtml(html);

            var sb = new System.Text.StringBuilder();
            AppendText(doc.DocumentNode, sb);

            // Entities are decoded after the tags are walked, so a literal "&lt;b&gt;" becomes
            // visible text and is never parsed as a tag.
            string text = HttpUtility.HtmlDecode(sb.ToString());
            text = Regex.Replace(text, @"[ \t\u00A0]+", " ");
            // Surrounding spaces are trimmed from each line, and then runs of blank lines become
            // one, so nested blocks such as td inside tr inside table do not leave empty
            // statements.
            text = Regex.Replace(text, @" *\n *", "\n");
            text = Regex.Replace(text, @"\n{2,}", "\n");
            return text.Trim();
        }

        private static void AppendText(HtmlAgilityPack.HtmlNode node, System.Text.StringBuilder sb)
        {
            foreach (HtmlAgilityPack.HtmlNode child in node.ChildNodes)
            {
                if (child.NodeType == HtmlAgilityPack.HtmlNodeType.Text)
                {
                    sb.Append(Regex.Replace(child.InnerText, @"[\r\n]+", " "));
                    continue;
                }

                // Comments and other non-element nodes add nothing.
                if (child.NodeType != HtmlAgilityPack.HtmlNodeType.Element)
                    continue;

                bool block = BlockTags.Contains(child.Name);
                if (block)
                    sb.Append('\n');
                AppendText(child, sb);
                if (block)
                    sb.Append('\n');
            }
        }

        private static readonly HashSet<string> Abbreviations = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "e.g", "i.e", "etc", "vs", "dr", "mr", "mrs", "ms", "st", "no", "fig", "approx",
            "u.s", "u.k", "inc", "ltd", "jr", "sr", "min", "max", "cf", "p", "pp", "vol",
            "ch", "sec", "eq", "ref", "tbl",
        };

        /// <summary>
        /// Sentence segmentation that does not shatter on "e.g." / "Dr." / "12.5". Splits on
        /// ".!?" (and runs of them), keeps any closing quote or bracket attached, and cuts at
        /// each line break first since a label and the sentence under it are different things.
        /// </summary>
        public static List<string> SplitStatements(string text)
        {
            var result = new List<string>();
            if (string.IsNullOrWhiteSpace(text))
                return result;

            foreach (string rawLine in text.Split('\n'))
            {
                string line = rawLine.Trim();
                if (line.Length == 0)
                    continue;

                int start = 0;
                // A break needs whitespace followed by a capital, a digit, a quote or a bracket,
                // so "12.5" and "e.g. the" never split.
                foreach (Match m in Regex.Matches(line, @"[.!?]+[""')\]]*\s+(?=[A-Z0-9""'(\[])"))
                {
                    int end = m.Index + m.Length;
                    string before = line.Substring(start, m.Index - start);
                    // For example, "see Dr." gives lastWord "Dr", and a trailing dot on "e.g." is
                    // trimmed so it matches "e.g".
                    string lastWord = Regex.Match(before, @"([A-Za-z.]+)$").Groups[1].Value.TrimEnd('.');

                    // A single capital before a dot, such as an initial in "J. Smith", is also not
                    // treated as a sentence end.
                    if (line[m.Index] == '.' && (Abbreviations.Contains(lastWord) || Regex.IsMatch(lastWord, @"^[A-Z]$")))
                        continue;

                    result.Add(line.Substring(start, end - start).Trim());
                    start = end;
                }

                if (start < line.Length)
                    result.Add(line.Substring(start).Trim());
            }

            return result.Where(s => s.Length > 0).ToList();
        }

        public static bool IsWorthChecking(string statement)
        {
            if (string.IsNullOrWhiteSpace(statement))
                return false;

            // Questions are not claims; closing quotes, brackets and spaces are trimmed first so
            // that "Why?" followed by a closing quote is still caught.
            if (statement.TrimEnd('"', '\'', ')', ' ', '”').EndsWith("?"))
                return false;

            // At least four words and a sentence's worth of letters. "Introduction", "17.2",
            // "Learning Objective" and a bare number are all metadata, not something to judge.
            int words = Regex.Matches(statement, @"[A-Za-z0-9][A-Za-z0-9'’\-]*").Count;
            int letters = statement.Count(char.IsLetter);
            // Both limits must hold. For example, "It is 17.2 mg" has four words but only six
            // letters, so it fails.
            return words >= 4 && letters >= 12;
        }

        /// <summary>
        /// The reading-likeness backstop for when there is no catalog entry to say what is prose.
        /// This only ever gates the guess, and a bad guess costs one wasted sentence rather than
        /// a wrong verdict.
        /// </summary>
        private static bool ReadsLikeProse(string s)
        {
            if (string.IsNullOrWhiteSpace(s))
                return false;

            s = s.Trim();
            // Anything under 20 characters is rejected outright, before any pattern is tried.
            if (s.Length < 20)
                return false;

            // Semicolon-separated values (processor sizes, attachment lists).
            if (Regex.IsMatch(s, @"^[\w ,\-]+;$"))
                return false;

            // URLs, GUIDs and file names.
            if (Regex.IsMatch(s, @"\bhttps?://", RegexOptions.IgnoreCase))
                return false;
            if (Regex.IsMatch(s, @"\b[a-f0-9]{8}-[a-f0-9]{4}-[a-f0-9]{4}-[a-f0-9]{4}-[a-f0-9]{12}\b", RegexOptions.IgnoreCase))
                return false;
            if (Regex.IsMatch(s, @"^[\w\-. ]+\.(png|jpe?g|gif|svg|mp4|webm|mp3|wav|vtt|pdf|docx|pptx|html?)$", RegexOptions.IgnoreCase))
                return false;

            // Leading braces or brackets are treated as serialized data.
            if (s.StartsWith("{") || s.StartsWith("[") || s.StartsWith("<"))
                return false;

            int words = Regex.Matches(s, "[A-Za-z]{2,}").Count;
            return words >= 4;
        }

        public static string NormalizeForMatch(string s)
        {
            if (string.IsNullOrEmpty(s))
                return string.Empty;

            // The model is instructed to copy text exactly, but it still quotes ' where the field
            // has ’ and reflows a line break, so typographic quotes, dashes and spacing are folded.
            var sb = new System.Text.StringBuilder(s.Length);
            foreach (char c in s)
            {
                switch (c)
                {
                    case '‘':
                    case '’':
                    case '‛':
                    case '′':
                        sb.Append('\'');
                        break;
                    case '“':
                    case '”':
                    case '‟':
                    case '″':
                        sb.Append('"');
                        break;
                    case '‐':
                    case '‑':
                    case '‒':
                    case '–':
                    case '—':
                    case '−':
                        sb.Append('-');
                        break;
                    case '\u00A0':
                        sb.Append(' ');
                        break;
                    default:
                        // Every other character is lowercased with invariant culture, so the
                        // result does not depend on the machine's locale.
                        sb.Append(char.ToLowerInvariant(c));
                        break;
                }
            }

            return Regex.Replace(sb.ToString(), @"\s+", " ").Trim();
        }

        public static string Hash(string s)
        {
            using (var sha = SHA256.Create())
            {
                byte[] bytes = sha.ComputeHash(System.Text.Encoding.UTF8.GetBytes(s ?? string.Empty));
                // Only the first 16 of the 32 bytes are kept, which gives a 32-character uppercase
                // hexadecimal key.
                return BitConverter.ToString(bytes, 0, 16).Replace("-", string.Empty);
            }
        }

        private static string Truncate(string s, int max)
        {
            if (string.IsNullOrEmpty(s) || s.Length <= max)
                return s ?? string.Empty;
            // The ellipsis is added after the cut, so the result is max + 1 characters long.
            return s.Substring(0, max) + "…";
        }
    }
}
