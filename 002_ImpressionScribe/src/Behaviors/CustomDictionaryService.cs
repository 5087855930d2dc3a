/*
 * Keeps a word list in a UTF-16 text file in the user's roaming application data
 * Microsoft\Spelling\neutral folder, one word per line, under an optional "#LID" header line.
 * Every read goes through EnsureExists. EnsureExists creates the folder and file, or puts the
 * header above an existing file that lacks it. GetWords drops the header, blank lines and
 * case-insensitive duplicates, then sorts what is left. AddWord and RemoveWord load that list into
 * a case-insensitive set and change it. SaveWords rewrites the whole file, but only when the set
 * actually changed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace ImpressionScribe.Behaviors
{
    /// <summary>
    /// Manages ImpressionCustom.dic in the same format used by the shared editor dictionary.
    /// </summary>
    public static class CustomDictionaryService
    {
        // Optional metadata line.
        private const string HeaderLine = "#LID 1033";

        /// <summary>
        /// Resolved once, when the type is first used, from the current user's roaming application
        /// data folder.
        /// </summary>
        private static readonly string SpellingRoot = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "Microsoft",
            "Spelling");

        private static readonly string FolderPath = Path.Combine(SpellingRoot, "neutral");
        private static readonly string DictionaryPath = Path.Combine(FolderPath, "ImpressionCustom.dic");

        /// <summary>
        /// Returns the full path to the shared custom dictionary used by the editor.
        /// </summary>
        public static string PathToDictionary => DictionaryPath;

        /// <summary>
        /// Ensures the shared spelling folder and ImpressionCustom.dic exist.
        /// </summary>
        public static void EnsureExists()
        {
            // CreateDirectory does nothing when the folder already exists, so this can run before
            // every read.
            Directory.CreateDirectory(FolderPath);

            if (!File.Exists(DictionaryPath))
            {
                // A new file holds just the header line when HeaderLine is non-empty, and is empty
                // otherwise.
                if (!string.IsNullOrEmpty(HeaderLine))
                {
                    File.WriteAllText(DictionaryPath,
                        HeaderLine + Environment.NewLine,
                        Encoding.Unicode);
                }
                else
                {
                    File.WriteAllText(DictionaryPath,
                        string.Empty,
                        Encoding.Unicode);
                }

                // A new file already has its header, so the check for a missing header is skipped.
                return;
            }

            if (!string.IsNullOrEmpty(HeaderLine))
            {
                var existingLines = File.ReadAllLines(DictionaryPath, Encoding.Unicode);

                // An existing file gets HeaderLine put above its lines when its first line doesn't
                // start with "#LID", case-insensitively. An empty file counts too, and the whole
                // file is rewritten.
                if (existingLines.Length == 0 ||
                    !existingLines[0].StartsWith("#LID", StringComparison.OrdinalIgnoreCase))
                {
                    var updatedLines = new List<string> { HeaderLine };
                    updatedLines.AddRange(existingLines);

                    File.WriteAllLines(DictionaryPath, updatedLines, Encoding.Unicode);
                }
            }
        }

        /// <summary>
        /// Skips a leading "#LID" line but leaves blank lines and duplicates for GetWords to
        /// filter.
        /// </summary>
        private static IEnumerable<string> ReadRawLines()
        {
            EnsureExists();

            var lines = File.ReadAllLines(DictionaryPath, Encoding.Unicode);

            if (!string.IsNullOrEmpty(HeaderLine) &&
                lines.Length > 0 &&
                lines[0].StartsWith("#LID", StringComparison.OrdinalIgnoreCase))
            {
                return lines.Skip(1);
            }

            return lines;
        }

        public static IReadOnlyList<string> GetWords()
        {
            // Lines are not trimmed, so " foo" and "foo" stay distinct. Distinct keeps the first
            // casing met in file order: with "Foo" then "foo", only "Foo" survives.
            return ReadRawLines()
                .Where(l => !string.IsNullOrWhiteSpace(l))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(l => l, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        public static void AddWord(string word)
        {
            if (string.IsNullOrWhiteSpace(word))
                return;

            word = word.Trim();

            // The set compares case-insensitively, so adding "Word" when "word" is stored returns
            // false and the file is not rewritten.
            var words = new HashSet<string>(GetWords(), StringComparer.OrdinalIgnoreCase);

            if (words.Add(word))
                SaveWords(words);
        }

        public static void RemoveWord(string word)
        {
            if (string.IsNullOrWhiteSpace(word))
                return;

            var words = new HashSet<string>(GetWords(), StringComparer.OrdinalIgnoreCase);

            // Removal also matches case-insensitively, so RemoveWord(" FOO ") deletes a stored
            // "foo".
            if (words.Remove(word.Trim()))
                SaveWords(words);
        }

        /// <summary>
        /// Overwrites the file with the header, if any, and then the words in case-insensitive
        /// order. It does not call EnsureExists; callers read through GetWords first, which creates
        /// the folder.
        /// </summary>
        private static void SaveWords(IEnumerable<string> words)
        {
            var lines = new List<string>();

            if (!string.IsNullOrEmpty(HeaderLine))
            {
                lines.Add(HeaderLine);
            }

            lines.AddRange(words
                .OrderBy(w => w, StringComparer.OrdinalIgnoreCase));

            File.WriteAllLines(DictionaryPath, lines, Encoding.Unicode);
        }
    }
}
